Imports System.Globalization

''' <summary>
''' Shared settings panel for automatic position beacons. Logic that is
''' shared between forms, such as input validation and populating text
''' boxes with values, is located here.
''' </summary>
Partial Public Class BeaconSettingsPanel

    ''' <summary>The number of seconds in each minute.</summary>
    Private Const SecondsPerMinute As Integer = 60

    ''' <summary>The maximum number of degrees allowed in a heading change value.</summary>
    Private Const MaximumHeadingChangeDegrees As Integer = 180

    ''' <summary>The format of numbers including no digits after the decimal point.</summary>
    Private Const WholeNumberFormat As String = "##0" ' Number with no digits after the decimal point

    ''' <summary>The shortest allowed beacon interval, in seconds.</summary>
    Private Const MinimumBeaconingIntervalSeconds As Integer = 30

    ''' <summary>The longest allowed beacon interval, in seconds.</summary>
    Private Const MaximumBeaconingIntervalSeconds As Integer = 2147483

    ''' <summary>Whether this panel is available (true) or unavailable (false).</summary>
    Private _isAvailable As Boolean = True

    ''' <summary>The state of the enabled checkbox when unavailable.</summary>
    Private _checkedStateWhileUnavailable As Boolean

    ''' <summary>Whether the panel is loading values from the data store.</summary>
    Private _isLoading As Boolean

    ''' <summary>Whether the user has requested metric units (true) or imperial units (false).</summary>
    Private _isMetric As Boolean

    ''' <summary>Indicates that one of the settings has changed.</summary>
    Public Event SettingsChanged As EventHandler

    ' ----- Position format controls -----------------------------------------
    '
    ' These controls (a serialization format and a Mic-E status) are created
    ' and laid out in code rather than in the designer. They are shown only
    ' for TNCs that allow setting the beacon format.

    ''' <summary>The top positions of the rows of the panel.</summary>
    Private Const ContentRowTop As Integer = 141
    ''' <summary>
    ''' The rows are 37 apart: 141, 178 and 215.
    ''' </summary>
    Private Const FormatRowTop As Integer = 178
    Private Const StatusRowTop As Integer = 215

    ''' <summary>Column measurements of the panel.</summary>
    Private Const LabelLeft As Integer = 42
    Private Const ComboLeft As Integer = 215
    Private Const ComboWidth As Integer = 285
    Private Const NoteWidth As Integer = 540

    Private Const StandardFormatText As String = "Standard"
    Private Const CompactFormatText As String = "Compact (LoRa)"
    Private Const MicEFormatText As String = "Mic-E (with status)"
    Private Const MicEUnavailableText As String = "ⓘ Mic-E isn't available with this TNC type."
    Private Const LoRaHintText As String = "ⓘ Most LoRa APRS stations use Compact."

    Private Const EmergencyQuestion As String = "Emergency alerts other stations and websites such as aprs.fi. Use it only in a real emergency.

Send Emergency beacons on this TNC?"

    Private ReadOnly _formatLabel As New Label
    Private ReadOnly _formatComboBox As New ComboBox
    Private ReadOnly _statusLabel As New Label
    Private ReadOnly _statusComboBox As New ComboBox
    Private ReadOnly _noteLabel As New Label
    Private ReadOnly _formatToolTip As New ToolTip

    ''' <summary>One choice in the position format/encoding list.</summary>
    Private NotInheritable Class FormatChoice
        ''' <summary>
        ''' The ComboBox shows each entry through ToString, which returns Text.
        ''' </summary>
        Public ReadOnly Value As BeaconPositionFormat
        Public ReadOnly Text As String
        Public ReadOnly ToolTipText As String
        Public Sub New(value As BeaconPositionFormat, text As String, toolTipText As String)
            Me.Value = value
            Me.Text = text
            Me.ToolTipText = toolTipText
        End Sub
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>One choice in the Mic-E status list.</summary>
    Private NotInheritable Class StatusChoice
        Public ReadOnly Value As MicEStatus
        Public ReadOnly Text As String
        Public Sub New(value As MicEStatus, text As String)
            Me.Value = value
            Me.Text = text
        End Sub
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>Whether to show the format and status rows.</summary>
    Private _isPositionFormatShown As Boolean

    ''' <summary>Whether the format is chosen automatically.</summary>
    Private _isFormatAutomatic As Boolean = True

    ''' <summary>
    ''' This value is used when a stored explicit format is loaded over it; in automatic mode it is
    ''' not shown.
    ''' </summary>
    Private _selectedFormat As BeaconPositionFormat = BeaconPositionFormat.Uncompressed
    Private _selectedStatus As MicEStatus = MicEStatus.EnRoute
    Private _supportsMicE As Boolean
    Private _isLoRa As Boolean
    Private _isReadOnly As Boolean

    ''' <summary>Short, one-time note to show next to the format list (empty for no note).</summary>
    Private _formatNotice As String = String.Empty

    ''' <summary>Whether the form is loading values from the data store.</summary>
    Private _isFormatLoading As Boolean

    ' ----- Send Objects checkbox -----------------------------------------

    ''' <summary>Vertical position of the send objects checkbox when the format rows are shown.</summary>
    Private Const SendObjectsTopWithFormat As Integer = StatusRowTop + 54

    ''' <summary>Vertical position of the send objects checkbox when the format row is not shown.</summary>
    Private Const SendObjectsTopWithoutFormat As Integer = FormatRowTop

    Private ReadOnly _sendObjectsCheckBox As New CheckBox

    ' ----- Content checkboxes ---------------------------------------------

    ''' <summary>The left column position for optional content checkboxes.</summary>
    Private Const ContentSecondColumnLeft As Integer = ComboLeft

    Private ReadOnly _altitudeCheckBox As New CheckBox
    Private ReadOnly _courseSpeedCheckBox As New CheckBox

    ''' <summary>Sets up the position format and Mic-E status controls.</summary>
    Public Sub New()
        InitializeComponent()
        ' This runs after InitializeComponent, so the code-built controls join the designer's
        ' controls and use the same row positions.
        CreatePositionFormatControls()
    End Sub

    ''' <summary>Gets or sets the text of the checkbox.</summary>
    Friend Property CheckBoxText() As String
        Get
            Return EnabledCheckBox.Text
        End Get
        Set(value As String)
            EnabledCheckBox.Text = value
        End Set
    End Property

    ''' <summary>Gets whether the checkbox is checked.</summary>
    Friend ReadOnly Property IsBeaconChecked() As Boolean
        Get
            Return EnabledCheckBox.Checked
        End Get
    End Property

    ''' <summary>Gets whether the TNC is supposed to be beaconing.</summary>
    Friend ReadOnly Property IsBeaconIntended() As Boolean
        Get
            ' While unavailable, the checkbox is forced off, so the remembered state holds the
            ' real intent.
            Return If(_isAvailable, EnabledCheckBox.Checked, _checkedStateWhileUnavailable)
        End Get
    End Property

    ''' <summary>
    ''' Loads the field values.
    ''' </summary>
    ''' <param name="isEnabled">Whether the checkbox is enabled or disabled.</param>
    ''' <param name="intervalSeconds">The number of seconds between regularly scheduled beacons.</param>
    ''' <param name="distanceMiles">The distance, in miles, for smart beaconing.</param>
    ''' <param name="headingChangeDegrees">The change in degrees for turn-based beacons.</param>
    Friend Sub LoadValues(isEnabled As Boolean, intervalSeconds As Integer, distanceMiles As Integer, headingChangeDegrees As Integer)
        ' The unit choice is captured once here. TryReadFields parses with the same flag, so the
        ' text is read in the unit it was shown in.
        _isMetric = Main._metric
        _isLoading = True
        Try
            EnabledCheckBox.Checked = isEnabled
            _checkedStateWhileUnavailable = isEnabled
            ' For example, 150 seconds shows as 2 minutes and 30 seconds.
            IntervalMinutesTextBox.Text = (intervalSeconds \ SecondsPerMinute).ToString(CultureInfo.CurrentCulture)
            IntervalSecondsTextBox.Text = (intervalSeconds Mod SecondsPerMinute).ToString(CultureInfo.CurrentCulture)
            If _isMetric Then
                ' The "##0" format shows the distance as a whole number of kilometres.
                DistanceTextBox.Text = functions.convertMilesToKilometers(distanceMiles).ToString(WholeNumberFormat, CultureInfo.CurrentCulture)
                DistanceUnitLabel.Text = "km"
            Else
                DistanceTextBox.Text = distanceMiles.ToString(WholeNumberFormat, CultureInfo.CurrentCulture)
                DistanceUnitLabel.Text = "miles"
            End If
            HeadingTextBox.Text = headingChangeDegrees.ToString(CultureInfo.CurrentCulture)
        Finally
            _isLoading = False
        End Try
        ' This is called after the flag is cleared, because the CheckedChanged handler skipped it
        ' during loading.
        UpdateFieldStates()
    End Sub

    ''' <summary>
    ''' Validates the user's input for this panel. If a problem is found, an
    ''' error message is set and the offending control is returned.
    ''' </summary>
    ''' <param name="destinationLabel">The name of the device the settings apply to.</param>
    ''' <param name="errorMessage">On return, the error message if validation failed.</param>
    ''' <param name="invalidControl">On return, the control containing invalid input.</param>
    ''' <returns>True if the input was valid, false if not.</returns>
    Friend Function ValidateInput(destinationLabel As String, ByRef errorMessage As String, ByRef invalidControl As Control) As Boolean
        errorMessage = String.Empty
        invalidControl = Nothing

        ' When beaconing is off, the input is valid whatever the fields contain.
        If Not EnabledCheckBox.Checked Then
            ' Automatic beaconing is disabled, so no more need for checking.
            Return True
        End If

        ' Passing Nothing for the ByRef Integer parameters makes Visual Basic pass temporaries.
        ' The parsed values are discarded; only the result and the error matter here.
        Return TryReadFields(destinationLabel, Nothing, Nothing, Nothing, errorMessage, invalidControl)
    End Function

    ''' <summary>
    ''' Attempts to read the values from the fields.
    ''' </summary>
    ''' <param name="intervalSeconds">On return, the interval, in seconds.</param>
    ''' <param name="distanceMiles">On return, the distance, in miles.</param>
    ''' <param name="headingChangeDegrees">On return, the change in degrees.</param>
    ''' <returns>True for success, false for failure.</returns>
    Friend Function TryGetValues(ByRef intervalSeconds As Integer, ByRef distanceMiles As Integer, ByRef headingChangeDegrees As Integer) As Boolean
        Dim errorMessage As String = String.Empty
        Dim invalidControl As Control = Nothing
        ' The error text and control are discarded. Unlike ValidateInput, this does not look at
        ' the checkbox, so bad field text fails even when beaconing is off.
        Return TryReadFields(String.Empty, intervalSeconds, distanceMiles, headingChangeDegrees, errorMessage, invalidControl)
    End Function

    ''' <summary>
    ''' Sets whether beaconing is available.
    ''' </summary>
    ''' <param name="isAvailable">True if it is available, false if not.</param>
    ''' <param name="unavailableReason">The reason, if not available.</param>
    Friend Sub SetBeaconAvailability(isAvailable As Boolean, unavailableReason As String)
        ' The reason text is refreshed on every call, even when availability itself does not
        ' change.
        UnavailableReasonLabel.Text = If(isAvailable, String.Empty, unavailableReason)
        ' Acting only on a real change matters. A second call with isAvailable False would
        ' otherwise copy the already-forced False into _checkedStateWhileUnavailable and lose the
        ' user's choice.
        If isAvailable <> _isAvailable Then
            _isAvailable = isAvailable
            ' The loading flag keeps CheckedChanged from reacting to the changes below. The fields
            ' are then updated and SettingsChanged is raised once after the Try.
            _isLoading = True
            Try
                If isAvailable Then
                    EnabledCheckBox.Enabled = True
                    EnabledCheckBox.Checked = _checkedStateWhileUnavailable
                Else
                    ' Save the user's choice before forcing the box off, so that IsBeaconIntended
                    ' and a later return to availability can use it.
                    _checkedStateWhileUnavailable = EnabledCheckBox.Checked
                    EnabledCheckBox.Checked = False
                    EnabledCheckBox.Enabled = False
                End If
            Finally
                _isLoading = False
            End Try
            UpdateFieldStates()
            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Attempts to read the fields into the specified values.
    ''' </summary>
    ''' <param name="destinationLabel">The name of the device to beacon to.</param>
    ''' <param name="intervalSeconds">The interval, in seconds.</param>
    ''' <param name="distanceMiles">The smart beaconing distance, in miles.</param>
    ''' <param name="headingChangeDegrees">The smart beaconing heading change, in degrees.</param>
    ''' <param name="errorMessage">On return, the error message to show.</param>
    ''' <param name="invalidControl">On return, the control containing invalid input.</param>
    ''' <returns>True for success, false for failure.</returns>
    Private Function TryReadFields(destinationLabel As String, ByRef intervalSeconds As Integer, ByRef distanceMiles As Integer, ByRef headingChangeDegrees As Integer, ByRef errorMessage As String, ByRef invalidControl As Control) As Boolean
        ' The fields are checked in order, and the first failure stops the check, so only one
        ' error and control are reported.
        If Not TryReadInterval(destinationLabel, intervalSeconds, errorMessage, invalidControl) Then
            Return False
        End If

        Dim distanceText As String = DistanceTextBox.Text.Trim()
        Dim didReadDistance As Boolean
        If _isMetric Then
            Dim kilometers As Double
            ' In metric mode, fractional kilometres are accepted. The upper bound is checked
            ' before conversion.
            didReadDistance = Double.TryParse(distanceText, NumberStyles.Float, CultureInfo.CurrentCulture, kilometers) AndAlso kilometers >= 0 AndAlso kilometers <= Integer.MaxValue
            If didReadDistance Then
                ' Convert.ToInt32 rounds to the nearest whole mile, with halves going to even: 2.5
                ' gives 2, and 3.5 gives 4.
                distanceMiles = Convert.ToInt32(functions.convertKilometersToMiles(kilometers))
            End If
        Else
            ' In imperial mode, only whole miles are accepted, so "2.5" fails.
            didReadDistance = Integer.TryParse(distanceText, NumberStyles.Integer, CultureInfo.CurrentCulture, distanceMiles) AndAlso distanceMiles >= 0
        End If
        If Not didReadDistance Then
            errorMessage = "Please enter a valid number for the smart beaconing distance of " & destinationLabel & "."
            invalidControl = DistanceTextBox
            Return False
        End If

        ' Both 0 and 180 are accepted.
        If Not Integer.TryParse(HeadingTextBox.Text.Trim(), NumberStyles.Integer, CultureInfo.CurrentCulture, headingChangeDegrees) OrElse headingChangeDegrees < 0 OrElse headingChangeDegrees > MaximumHeadingChangeDegrees Then
            errorMessage = "Please enter a heading change between 0 and " & MaximumHeadingChangeDegrees.ToString(CultureInfo.CurrentCulture) & " degrees for " & destinationLabel & "."
            invalidControl = HeadingTextBox
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Attempts to read the beacon interval.
    ''' </summary>
    ''' <param name="destinationLabel">The name of the device to beacon to.</param>
    ''' <param name="intervalSeconds">On return, the interval, in seconds.</param>
    ''' <param name="errorMessage">On return, the error message to show.</param>
    ''' <param name="invalidControl">On return, the control containing invalid input.</param>
    ''' <returns>True for success, false for failure.</returns>
    Private Function TryReadInterval(destinationLabel As String, ByRef intervalSeconds As Integer, ByRef errorMessage As String, ByRef invalidControl As Control) As Boolean
        Dim intervalMinutes As Integer
        If Not Integer.TryParse(IntervalMinutesTextBox.Text.Trim(), NumberStyles.Integer, CultureInfo.CurrentCulture, intervalMinutes) OrElse intervalMinutes < 0 Then
            errorMessage = "Please enter a whole number of minutes for the beacon interval of " & destinationLabel & "."
            invalidControl = IntervalMinutesTextBox
            Return False
        End If
        Dim intervalRemainderSeconds As Integer
        ' Seconds are not capped at 59. For example, 1 minute and 90 seconds reads as 150 seconds.
        If Not Integer.TryParse(IntervalSecondsTextBox.Text.Trim(), NumberStyles.Integer, CultureInfo.CurrentCulture, intervalRemainderSeconds) OrElse intervalRemainderSeconds < 0 Then
            errorMessage = "Please enter a whole number of seconds for the beacon interval of " & destinationLabel & "."
            invalidControl = IntervalSecondsTextBox
            Return False
        End If
        ' The 60L forces Long arithmetic, so a huge minute count cannot overflow before the range
        ' check. For example, 35,792 minutes is 2,147,520 seconds, which is then rejected as too
        ' long.
        Dim longIntervalSeconds As Long = intervalMinutes * 60L + intervalRemainderSeconds
        ' At the maximum, 2,147,483 seconds times 1000 is still below Integer.MaxValue.
        If longIntervalSeconds < MinimumBeaconingIntervalSeconds OrElse longIntervalSeconds > MaximumBeaconingIntervalSeconds Then
            errorMessage = "The beacon interval for " & destinationLabel & " must be at least " & MinimumBeaconingIntervalSeconds.ToString(CultureInfo.CurrentCulture) & " seconds."
            invalidControl = IntervalMinutesTextBox
            Return False
        End If
        intervalSeconds = CInt(longIntervalSeconds)
        Return True
    End Function

    ''' <summary>Enables or disables each field based on whether position beaconing is enabled.</summary>
    Private Sub UpdateFieldStates()
        ' Checked is False while beaconing is unavailable, so every field is disabled then as
        ' well.
        Dim enabled As Boolean = EnabledCheckBox.Checked
        Dim fields = New Control() {
            IntervalLabel, IntervalMinutesTextBox, MinutesLabel, IntervalSecondsTextBox, SecondsLabel,
            SmartBeaconLabel, DistanceTextBox, DistanceUnitLabel, HeadingLabel, HeadingTextBox,
            DegreesLabel}
        For Each control As Control In fields
            control.Enabled = enabled
        Next
        UpdatePositionFormatEnabledState()
    End Sub

    ''' <summary>Enables or disables the user interface when beaconing is enabled or disabled.</summary>
    Private Sub EnabledCheckBox_CheckedChanged(sender As Object, e As EventArgs) Handles EnabledCheckBox.CheckedChanged
        If Not _isLoading Then
            UpdateFieldStates()
            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>Raises SettingsChanged when one of the interval text boxes is changed.</summary>
    Private Sub IntervalTextBox_TextChanged(sender As Object, e As EventArgs) Handles IntervalMinutesTextBox.TextChanged, IntervalSecondsTextBox.TextChanged
        If Not _isLoading Then
            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ' ----- Position format rows ------------------------------------------


    ''' <summary>
    ''' Creates this panel's position format and Mic-E status controls. They
    ''' are initially hidden, and are not actually shown until ShowPositionFormat
    ''' is called.
    ''' </summary>
    Private Sub CreatePositionFormatControls()
        _formatLabel.Text = "Position format"
        _formatLabel.AutoSize = True
        _formatLabel.Location = New Point(LabelLeft, FormatRowTop + 3)

        _formatComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        _formatComboBox.Location = New Point(ComboLeft, FormatRowTop)
        _formatComboBox.Size = New Size(ComboWidth, 28)

        _statusLabel.Text = "Mic-E status"
        _statusLabel.AutoSize = True
        _statusLabel.Location = New Point(LabelLeft, StatusRowTop + 3)

        _statusComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        _statusComboBox.Location = New Point(ComboLeft, StatusRowTop)
        _statusComboBox.Size = New Size(ComboWidth, 28)

        Dim statusChoices() As StatusChoice = {
            New StatusChoice(MicEStatus.OffDuty, "Off Duty"),
            New StatusChoice(MicEStatus.EnRoute, "En Route"),
            New StatusChoice(MicEStatus.InService, "In Service"),
            New StatusChoice(MicEStatus.Returning, "Returning"),
            New StatusChoice(MicEStatus.Committed, "Committed"),
            New StatusChoice(MicEStatus.Special, "Special"),
            New StatusChoice(MicEStatus.Priority, "Priority"),
            New StatusChoice(MicEStatus.Custom0, "Custom 0"),
            New StatusChoice(MicEStatus.Custom1, "Custom 1"),
            New StatusChoice(MicEStatus.Custom2, "Custom 2"),
            New StatusChoice(MicEStatus.Custom3, "Custom 3"),
            New StatusChoice(MicEStatus.Custom4, "Custom 4"),
            New StatusChoice(MicEStatus.Custom5, "Custom 5"),
            New StatusChoice(MicEStatus.Custom6, "Custom 6"),
            New StatusChoice(MicEStatus.Emergency, "Emergency")}
        _statusComboBox.Items.AddRange(statusChoices)

        _formatToolTip.SetToolTip(_statusComboBox, "Custom 0 to 6 are numbered statuses whose meaning you agree on with your group. Other stations see only the number. Emergency alerts other stations and websites: use it only in a real emergency.")

        _noteLabel.AutoSize = False
        ' This is the same position as the status row. RefreshPositionFormatRows never shows the
        ' note and the status row together.
        _noteLabel.Location = New Point(LabelLeft, StatusRowTop + 3)
        _noteLabel.Size = New Size(NoteWidth, 44)
        _noteLabel.ForeColor = Color.DimGray

        ' The send objects checkbox position depends on the rows shown above
        ' it, so it is placed at the format row until PlaceSendObjectsCheckBox
        ' moves it into place.
        _sendObjectsCheckBox.AutoSize = True
        ' The box stays checked until LoadSendObjects sets a stored value.
        _sendObjectsCheckBox.Checked = True
        _sendObjectsCheckBox.Location = New Point(LabelLeft, SendObjectsTopWithoutFormat)

        ' Content checkboxes are in two columns to avoid crowding the width.
        _altitudeCheckBox.AutoSize = True
        _altitudeCheckBox.Text = "Send my altitude"
        _altitudeCheckBox.Location = New Point(LabelLeft, ContentRowTop)
        _courseSpeedCheckBox.AutoSize = True
        _courseSpeedCheckBox.Text = "Send my course and speed"
        _courseSpeedCheckBox.Location = New Point(ContentSecondColumnLeft, ContentRowTop)
        Me.Controls.Add(_altitudeCheckBox)
        Me.Controls.Add(_courseSpeedCheckBox)
        AddHandler _altitudeCheckBox.CheckedChanged, AddressOf BeaconContentCheckBox_CheckedChanged
        AddHandler _courseSpeedCheckBox.CheckedChanged, AddressOf BeaconContentCheckBox_CheckedChanged

        ' These stay hidden until ShowPositionFormat or ShowSendObjects is called. The altitude
        ' and course boxes added above are always visible.
        For Each control As Control In New Control() {_formatLabel, _formatComboBox, _statusLabel, _statusComboBox, _noteLabel,
                             _sendObjectsCheckBox}
            control.Visible = False
            Me.Controls.Add(control)
        Next

        AddHandler _sendObjectsCheckBox.CheckedChanged, AddressOf SendObjectsCheckBox_CheckedChanged
        AddHandler _formatComboBox.SelectedIndexChanged, AddressOf FormatComboBox_SelectedIndexChanged
        AddHandler _statusComboBox.SelectedIndexChanged, AddressOf StatusComboBox_SelectedIndexChanged

        ' The tooltip is not in the components container, so it has to be disposed here.
        AddHandler Me.Disposed, Sub(disposedSender, disposedArgs)
                                    _formatToolTip.Dispose()
                                End Sub
    End Sub

    ''' <summary>
    ''' Shows or hides the position format and Mic-E status rows, and moves
    ''' the send objects checkbox accordingly.
    ''' </summary>
    ''' <param name="isShown">True to show the rows, false to hide them.</param>
    Friend Sub ShowPositionFormat(isShown As Boolean)
        _isPositionFormatShown = isShown
        RefreshPositionFormatRows()
        PlaceSendObjectsCheckBox()
    End Sub

    ' ----- Beacon content checkboxes -------------------------------------

    ''' <summary>
    ''' Loads the beacon content checkboxes, without raising SettingsChanged.
    ''' </summary>
    ''' <param name="includesAltitude">True if altitude is to be included.</param>
    ''' <param name="includesCourseSpeed">True if course and speed are to be included.</param>
    Friend Sub LoadBeaconContent(includesAltitude As Boolean, includesCourseSpeed As Boolean)
        ' The earlier flag is restored rather than cleared, so this can run inside another load
        ' without ending that load early.
        Dim wasLoading As Boolean = _isLoading
        _isLoading = True
        Try
            _altitudeCheckBox.Checked = includesAltitude
            _courseSpeedCheckBox.Checked = includesCourseSpeed
        Finally
            _isLoading = wasLoading
        End Try
    End Sub

    ''' <summary>True if the beacon includes the altitude.</summary>
    Friend ReadOnly Property IncludesAltitude() As Boolean
        Get
            Return _altitudeCheckBox.Checked
        End Get
    End Property

    ''' <summary>True if the beacon includes the course and speed.</summary>
    Friend ReadOnly Property IncludesCourseSpeed() As Boolean
        Get
            Return _courseSpeedCheckBox.Checked
        End Get
    End Property

    ''' <summary>Raises SettingsChanged when a content checkbox is changed.</summary>
    Private Sub BeaconContentCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If Not _isLoading Then
            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ' ----- Send Objects checkbox -----------------------------------------

    ''' <summary>
    ''' Shows the send objects checkbox with a provided caption and repositions
    ''' it depending on whether the position format row is also shown.
    ''' </summary>
    ''' <param name="text">The caption telling what is being sent.</param>
    Friend Sub ShowSendObjects(text As String)
        _sendObjectsCheckBox.Text = text
        _sendObjectsCheckBox.Visible = True
        PlaceSendObjectsCheckBox()
    End Sub

    ''' <summary>Moves the checkbox based on whether the position format is shown.</summary>
    Private Sub PlaceSendObjectsCheckBox()
        ' The code-built controls can be moved by scaling after they are placed. The format
        ' combo's drift from its constant gives the factor. For example, a Top of 267 against 178
        ' gives 1.5, so the checkbox goes to 63, 404 instead of 42, 269.
        Dim scale As Single = _formatComboBox.Top / CSng(FormatRowTop)
        Dim top As Integer = If(_isPositionFormatShown, SendObjectsTopWithFormat, SendObjectsTopWithoutFormat)
        _sendObjectsCheckBox.Location = New Point(CInt(LabelLeft * scale), CInt(top * scale))
    End Sub

    ''' <summary>
    ''' Loads the send objects checkbox value, without raising SettingsChanged.
    ''' </summary>
    ''' <param name="isSendingObjects">Whether objects are to be sent (true) or not (false).</param>
    Friend Sub LoadSendObjects(isSendingObjects As Boolean)
        ' The earlier flag is restored so that an enclosing load keeps suppressing events.
        Dim wasLoading As Boolean = _isLoading
        _isLoading = True
        Try
            _sendObjectsCheckBox.Checked = isSendingObjects
        Finally
            _isLoading = wasLoading
        End Try
    End Sub

    ''' <summary>True if the user wants to send objects.</summary>
    Friend ReadOnly Property IsSendObjectsChecked() As Boolean
        Get
            Return _sendObjectsCheckBox.Checked
        End Get
    End Property

    ''' <summary>Shows whether the send objects box is enabled or disabled.</summary>
    ''' <param name="isEnabled">True to enable it, false to disable it.</param>
    Friend Sub SetSendObjectsEnabled(isEnabled As Boolean)
        _sendObjectsCheckBox.Enabled = isEnabled
    End Sub

    ''' <summary>Raises SettingsChanged when the send objects checkbox is changed.</summary>
    Private Sub SendObjectsCheckBox_CheckedChanged(sender As Object, e As EventArgs)
        If Not _isLoading Then
            RaiseEvent SettingsChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ' ----- Load the position format --------------------------------------

    ''' <summary>
    ''' Loads the stored position format and Mic-E status, without raising
    ''' SettingsChanged. A stored value outside the range of defined formats
    ''' selects automatic format selection.
    ''' </summary>
    ''' <param name="storedFormat">The position format setting to load.</param>
    ''' <param name="status">The Mic-E status.</param>
    Friend Sub LoadPositionFormat(storedFormat As Integer, status As MicEStatus)
        ' Only the fields are set here. The lists show the loaded values once
        ' UpdatePositionFormatChoices rebuilds them, so it must be called afterwards.
        _isFormatLoading = True
        Try
            ' Both -1, as returned by PositionFormatSetting, and any value above 2 mean automatic
            ' selection. In automatic mode, _selectedFormat keeps whatever value it had before.
            _isFormatAutomatic = storedFormat < CInt(BeaconPositionFormat.Uncompressed) OrElse
                                 storedFormat > 2
            If Not _isFormatAutomatic Then
                _selectedFormat = CType(storedFormat, BeaconPositionFormat)
            End If
            _selectedStatus = status
            _formatNotice = String.Empty
        Finally
            _isFormatLoading = False
        End Try
    End Sub

    ' ----- Accept info about position format ----------------------------------------------



    ''' <summary>
    ''' Updates which position format choices are available for the selected
    ''' TNC type.
    ''' </summary>
    ''' <param name="supportsMicE">True if the TNC supports Mic-E.</param>
    ''' <param name="isLoRa">True if the TNC is LoRa.</param>
    ''' <param name="isReadOnly">True if the beacon settings are read-only.</param>
    ''' <param name="tncTypeText">The phrase to describe the TNC, such as "KPC-3", in the form that appears at the end of "isn't available with a ", such as "Mic-E isn't available with a KPC-3".</param>
    Friend Sub UpdatePositionFormatChoices(supportsMicE As Boolean, isLoRa As Boolean, isReadOnly As Boolean, tncTypeText As String)
        _supportsMicE = supportsMicE
        _isLoRa = isLoRa
        _isReadOnly = isReadOnly
        ' Only an explicit Mic-E choice is downgraded to Standard, with a notice that explains
        ' why. Automatic selection never yields Mic-E.
        If Not supportsMicE AndAlso Not _isFormatAutomatic AndAlso _selectedFormat = BeaconPositionFormat.MicE Then
            _selectedFormat = BeaconPositionFormat.Uncompressed
            _formatNotice = "Mic-E isn't available with a " & tncTypeText & ", so this TNC will send Standard beacons."
        ElseIf supportsMicE Then
            _formatNotice = String.Empty
        End If
        RebuildFormatList()
        RefreshPositionFormatRows()
    End Sub

    ''' <summary>
    ''' Gets the stored position format setting. Automatic selection is stored
    ''' as -1.
    ''' </summary>
    Friend ReadOnly Property PositionFormatSetting() As Integer
        Get
            ' LoadPositionFormat reads -1 back as automatic.
            If _isFormatAutomatic Then
                Return -1
            End If
            Return CInt(_selectedFormat)
        End Get
    End Property

    ''' <summary>The selected Mic-E status.</summary>
    Friend ReadOnly Property MicEStatusChoice() As MicEStatus
        Get
            Return _selectedStatus
        End Get
    End Property

    ''' <summary>The position format that will actually be used for the TNC's beacons.</summary>
    Private ReadOnly Property EffectiveFormat() As BeaconPositionFormat
        Get
            If _isFormatAutomatic Then
                ' Automatic selection: LoRa prefers the compressed position
                ' format, others are given the standard format.
                Return If(_isLoRa, BeaconPositionFormat.CompressedBase91, BeaconPositionFormat.Uncompressed)
            ElseIf _selectedFormat = BeaconPositionFormat.MicE AndAlso Not _supportsMicE Then
                Return BeaconPositionFormat.Uncompressed
            End If
            Return _selectedFormat
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the format drop-down list with the formats the TNC is capable
    ''' of using (BeaconPositionFormat.Uncompressed and BeaconPositionFormat.CompressedBase91 are always
    ''' available), and selects the entry the current format selection refers
    ''' to.
    ''' </summary>
    Private Sub RebuildFormatList()
        ' Selecting an entry below fires SelectedIndexChanged. Without this flag, the handler
        ' would treat that as a user choice, turn off automatic selection and raise
        ' SettingsChanged.
        _isFormatLoading = True
        Try
            ' Clearing can raise SelectedIndexChanged with nothing selected. The loading flag and
            ' the Nothing check in the handler both cover that.
            _formatComboBox.Items.Clear()
            _formatComboBox.Items.Add(New FormatChoice(BeaconPositionFormat.Uncompressed, StandardFormatText, "The usual APRS position. Works everywhere."))
            _formatComboBox.Items.Add(New FormatChoice(BeaconPositionFormat.CompressedBase91, CompactFormatText, "A shorter position (Base-91 compressed), and more precise. Recommended for LoRa, where every byte takes airtime."))
            If _supportsMicE Then
                _formatComboBox.Items.Add(New FormatChoice(BeaconPositionFormat.MicE, MicEFormatText, "The shortest position on 1200 baud, as sent by Kenwood and Yaesu radios. Includes a status such as En Route or Off Duty."))
            End If

            ' In automatic mode, this shows the automatically chosen format without storing it as
            ' an explicit choice.
            SelectFormatInList(EffectiveFormat)

            Dim statusIndex As Integer
            ' If the stored status is not in the list, the previous selection stays as it was.
            For statusIndex = 0 To _statusComboBox.Items.Count - 1
                If DirectCast(_statusComboBox.Items(statusIndex), StatusChoice).Value = _selectedStatus Then
                    _statusComboBox.SelectedIndex = statusIndex
                End If
            Next
        Finally
            _isFormatLoading = False
        End Try
    End Sub

    ''' <summary>Selects the format entry in the drop-down box that matches the provided format object.</summary>
    ''' <param name="format">The position format to select in the combo box.</param>
    Private Sub SelectFormatInList(format As BeaconPositionFormat)
        Dim index As Integer
        For index = 0 To _formatComboBox.Items.Count - 1
            If DirectCast(_formatComboBox.Items(index), FormatChoice).Value = format Then
                _formatComboBox.SelectedIndex = index
                Exit For
            End If
        Next
        UpdateFormatToolTip()
    End Sub

    ''' <summary>Shows a tooltip describing the selected format.</summary>
    Private Sub UpdateFormatToolTip()
        ' With no entry selected, the tooltip is cleared.
        Dim selected As FormatChoice = TryCast(_formatComboBox.SelectedItem, FormatChoice)
        _formatToolTip.SetToolTip(_formatComboBox, If(selected IsNot Nothing, selected.ToolTipText, String.Empty))
    End Sub

    ''' <summary>Refreshes the used rows.</summary>
    Private Sub RefreshPositionFormatRows()
        _formatLabel.Visible = _isPositionFormatShown
        _formatComboBox.Visible = _isPositionFormatShown
        ' The status row appears only when Mic-E is the format actually in use, not merely the
        ' stored one.
        Dim showStatus As Boolean = _isPositionFormatShown AndAlso EffectiveFormat = BeaconPositionFormat.MicE
        _statusLabel.Visible = showStatus
        _statusComboBox.Visible = showStatus
        Dim noteText As String = String.Empty
        ' The note label sits on the status row, so it is shown only while the status row is
        ' hidden. Read-only panels show no note.
        If _isPositionFormatShown AndAlso Not showStatus AndAlso Not _isReadOnly Then
            If _formatNotice <> String.Empty Then
                noteText = _formatNotice
                _noteLabel.ForeColor = Color.DarkOrange
            Else
                _noteLabel.ForeColor = Color.DimGray
                If Not _supportsMicE Then
                    noteText = MicEUnavailableText
                    _formatToolTip.SetToolTip(_noteLabel, "This radio or TNC sends its own packet header, so PinPoint can't add the Mic-E information to it. Use Standard or Compact instead.")
                ElseIf _isLoRa AndAlso EffectiveFormat = BeaconPositionFormat.Uncompressed Then
                    noteText = LoRaHintText
                End If
            End If
        End If
        _noteLabel.Text = noteText
        _noteLabel.Visible = noteText <> String.Empty
        UpdatePositionFormatEnabledState()
    End Sub

    ''' <summary>Enables or disables the format and content controls based on whether beaconing is enabled and not read-only.</summary>
    Private Sub UpdatePositionFormatEnabledState()
        ' Read-only disables the format and content boxes, but not the interval fields or the send
        ' objects box.
        Dim enabled As Boolean = EnabledCheckBox.Checked AndAlso Not _isReadOnly
        For Each control As Control In New Control() {_formatLabel, _formatComboBox, _statusLabel, _statusComboBox, _altitudeCheckBox, _courseSpeedCheckBox}
            control.Enabled = enabled
        Next
    End Sub

    Private Sub FormatComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _isFormatLoading Then
            Return
        End If
        Dim selected As FormatChoice = TryCast(_formatComboBox.SelectedItem, FormatChoice)
        If selected Is Nothing Then
            Return
        End If
        ' Any pick by the user ends automatic selection, even one that matches what automatic
        ' selection was showing. For example, picking Compact on a LoRa TNC stores Compact
        ' explicitly instead of -1.
        _isFormatAutomatic = False
        _selectedFormat = selected.Value
        _formatNotice = String.Empty
        UpdateFormatToolTip()
        RefreshPositionFormatRows()
        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
    End Sub
    Private Sub StatusComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        If _isFormatLoading Then
            Return
        End If
        Dim selected As StatusChoice = TryCast(_statusComboBox.SelectedItem, StatusChoice)
        If selected Is Nothing Then
            Return
        End If
        ' AndAlso short-circuits, so the question is asked only when changing into Emergency from
        ' another status. Re-selecting Emergency while it is already the status asks nothing.
        If selected.Value = MicEStatus.Emergency AndAlso _selectedStatus <> MicEStatus.Emergency AndAlso
           MsgBox(EmergencyQuestion, MsgBoxStyle.YesNo Or MsgBoxStyle.Critical, "Send Emergency Beacons?") <> MsgBoxResult.Yes Then
            ' On any answer but Yes, the list goes back to the previous status. The flag keeps
            ' that change from re-entering this handler, and no SettingsChanged is raised.
            _isFormatLoading = True
            Try
                Dim index As Integer
                For index = 0 To _statusComboBox.Items.Count - 1
                    If DirectCast(_statusComboBox.Items(index), StatusChoice).Value = _selectedStatus Then
                        _statusComboBox.SelectedIndex = index
                    End If
                Next
            Finally
                _isFormatLoading = False
            End Try
            Return
        End If
        _selectedStatus = selected.Value
        RaiseEvent SettingsChanged(Me, EventArgs.Empty)
    End Sub

End Class
