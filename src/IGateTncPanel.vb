' Lays out, loads, validates and saves the receive and transmit iGate settings of two TNCs, one
' column per TNC, with each column's controls held at the same index in parallel arrays. The host
' is expected to call LoadSettings to fill the controls from TncSettings.Load, and SetTncState
' whenever a TNC's activity or transmit ability changes. It should call TryValidate before
' SaveSettings, since saving does no range checking. Every state change funnels into
' ApplyEnabledStates, which reads the shared _isTncActive and _canTransmit flags together with the
' two switch check boxes. _isLoading keeps it from running once per control while settings are
' being loaded.
Imports System.Globalization

' The shared iGate configuration panel, with one column of settings for each
' of the two TNCs. The iGate switches are disabled when their TNC is not active,
' and the RF iGate options when the TNC cannot transmit.
Public Class IGateTncPanel
    Inherits UserControl

    ''' <summary>
    ''' Layout values are in pixels; label offsets and row tops are shared by both columns, and each
    ''' column's controls are placed relative to its left edge.
    ''' </summary>
    Private Const LabelLeft As Integer = 22
    Private Const SubLabelLeft As Integer = 44
    Private Const FirstColumnLeft As Integer = 350
    Private Const SecondColumnLeft As Integer = 465
    Private Const CheckBoxOffset As Integer = 30
    Private Const ColumnWidth As Integer = 100
    Private Const ViaPathDropDownWidth As Integer = 150

    Private Const HeaderTop As Integer = 0
    Private Const GateRowTop As Integer = 32
    Private Const DirectOnlyRowTop As Integer = 64
    ''' <summary>
    ''' The 42-pixel step from DirectOnlyRowTop to AllowTxRowTop, against 32 between the other rows,
    ''' leaves a gap between the receive rows and the transmit rows.
    ''' </summary>
    Private Const AllowTxRowTop As Integer = 106
    Private Const ViaPathRowTop As Integer = 138
    Private Const RequireDirectRowTop As Integer = 172
    Private Const Rate1RowTop As Integer = 204
    Private Const Rate5RowTop As Integer = 236
    Private Const PanelWidth As Integer = 575
    Private Const PanelHeight As Integer = 272
    ''' <summary>
    ''' Highest accepted rate limit; its three digits match the MaxLength of 3 given to the rate
    ''' boxes in AddNumberBox.
    ''' </summary>
    Private Const MaximumRateLimit As Integer = 999
    ''' <summary>
    ''' The arrays below are declared with upper bound TncCount - 1, giving two slots; index 0 is
    ''' TNC 1 and index 1 is TNC 2, matching the tncNumber - 1 and panelIndex + 1 conversions used
    ''' throughout.
    ''' </summary>
    Private Const TncCount As Integer = 2

    Private ReadOnly _gateCheckBoxes As CheckBox() = New CheckBox(TncCount - 1) {}
    Private ReadOnly _directOnlyCheckBoxes As CheckBox() = New CheckBox(TncCount - 1) {}
    Private ReadOnly _allowTxCheckBoxes As CheckBox() = New CheckBox(TncCount - 1) {}
    Private ReadOnly _viaPathComboBoxes As ComboBox() = New ComboBox(TncCount - 1) {}
    Private ReadOnly _requireDirectCheckBoxes As CheckBox() = New CheckBox(TncCount - 1) {}
    Private ReadOnly _rate1TextBoxes As TextBox() = New TextBox(TncCount - 1) {}
    Private ReadOnly _rate5TextBoxes As TextBox() = New TextBox(TncCount - 1) {}
    Private ReadOnly _headerLabels As Label() = New Label(TncCount - 1) {}
    ''' <summary>
    ''' The tooltip is not added to Controls, so the constructor disposes it explicitly when the
    ''' panel is disposed.
    ''' </summary>
    Private ReadOnly _toolTip As New ToolTip()

    ''' <summary>
    ''' Until SetTncState is called, TNC 1 is treated as active and TNC 2 as inactive, so TNC 2's
    ''' whole column starts disabled; both start as able to transmit.
    ''' </summary>
    Private ReadOnly _isTncActive As Boolean() = {True, False}
    Private ReadOnly _canTransmit As Boolean() = {True, True}

    ''' <summary>
    ''' Set by LoadSettings so the CheckedChanged events raised while filling the check boxes do not
    ''' recompute enabled states one control at a time.
    ''' </summary>
    Private _isLoading As Boolean

    Public Sub New()
        Me.Size = New Drawing.Size(PanelWidth, PanelHeight)

        AddRowLabel("iGate packets heard on this TNC to APRS-IS", LabelLeft, GateRowTop)
        AddRowLabel("Only packets heard directly (no digi hops)", SubLabelLeft, DirectOnlyRowTop)
        AddRowLabel("Allow APRS-IS to RF iGate on this TNC", LabelLeft, AllowTxRowTop)
        AddRowLabel("RF path for iGated packets", SubLabelLeft, ViaPathRowTop)
        AddRowLabel("Require destination heard directly", SubLabelLeft, RequireDirectRowTop)
        AddRowLabel("Rate limit (packets per minute)", SubLabelLeft, Rate1RowTop)
        AddRowLabel("Rate limit (packets per 5 minutes)", SubLabelLeft, Rate5RowTop)

        For panelIndex As Integer = 0 To TncCount - 1
            ' Only index 0 uses the first column; any other index is placed at SecondColumnLeft.
            ' With the offsets below, TNC 1's header sits at x = 350 + 30 - 10 = 370 and its check
            ' boxes at 380, while TNC 2's sit at 485 and 495.
            Dim columnLeft As Integer = If(panelIndex = 0, FirstColumnLeft, SecondColumnLeft)
            _headerLabels(panelIndex) = New Label() With {
                .AutoSize = True,
                .Text = "TNC " & (panelIndex + 1).ToString(CultureInfo.InvariantCulture),
                .Font = New Drawing.Font(Me.Font, FontStyle.Bold),
                .Location = New Drawing.Point(columnLeft + CheckBoxOffset - 10, HeaderTop)
            }
            Me.Controls.Add(_headerLabels(panelIndex))

            _gateCheckBoxes(panelIndex) = AddCheckBox(columnLeft + CheckBoxOffset, GateRowTop)
            _directOnlyCheckBoxes(panelIndex) = AddCheckBox(columnLeft + CheckBoxOffset, DirectOnlyRowTop)
            _allowTxCheckBoxes(panelIndex) = AddCheckBox(columnLeft + CheckBoxOffset, AllowTxRowTop)
            _requireDirectCheckBoxes(panelIndex) = AddCheckBox(columnLeft + CheckBoxOffset, RequireDirectRowTop)

            ' The via path box keeps the default editable style, so besides the three presets the
            ' user can type any path up to 40 characters, which is why TryValidate checks its
            ' text. The drop-down list is 150 pixels wide against a 100-pixel box so the longer
            ' presets show in full.
            _viaPathComboBoxes(panelIndex) = New ComboBox() With {
                .Location = New Drawing.Point(columnLeft, ViaPathRowTop - 3),
                .Size = New Drawing.Size(ColumnWidth, 28),
                .MaxLength = 40
            }
            _viaPathComboBoxes(panelIndex).Items.AddRange(New Object() {"WIDE1-1", "WIDE1-1,WIDE2-1", "WIDE1-1,WIDE2-2"})
            _viaPathComboBoxes(panelIndex).DropDownWidth = ViaPathDropDownWidth
            Me.Controls.Add(_viaPathComboBoxes(panelIndex))

            ' Rate boxes start 12 pixels left of the check boxes (x = 368 and 483) so the 60-pixel
            ' box lines up under them.
            _rate1TextBoxes(panelIndex) = AddNumberBox(columnLeft + CheckBoxOffset - 12, Rate1RowTop)
            _rate5TextBoxes(panelIndex) = AddNumberBox(columnLeft + CheckBoxOffset - 12, Rate5RowTop)

            ' Only these two switches change other controls' enabled state, so only they need a
            ' handler; the other check boxes affect nothing else.
            AddHandler _gateCheckBoxes(panelIndex).CheckedChanged, AddressOf Switch_CheckedChanged
            AddHandler _allowTxCheckBoxes(panelIndex).CheckedChanged, AddressOf Switch_CheckedChanged
        Next

        AddHandler Me.Disposed, Sub(disposedSender, disposedArgs) _toolTip.Dispose()
    End Sub

    ''' <summary>
    ''' Labels are shifted 3 pixels down, check boxes 2 down, rate boxes 2 up and the via path box 3
    ''' up, so the text in each row lines up despite the controls' different heights.
    ''' </summary>
    Private Sub AddRowLabel(ByVal text As String, ByVal left As Integer, ByVal top As Integer)
        Me.Controls.Add(New Label() With {
            .AutoSize = True,
            .Text = text,
            .Location = New Drawing.Point(left, top + 3)
        })
    End Sub

    Private Function AddCheckBox(ByVal left As Integer, ByVal top As Integer) As CheckBox
        Dim newCheckBox As New CheckBox() With {
            .AutoSize = True,
            .Location = New Drawing.Point(left, top + 2)
        }
        Me.Controls.Add(newCheckBox)
        Return newCheckBox
    End Function

    ''' <summary>
    ''' Number boxes limit typed input to three characters but do not restrict it to digits;
    ''' non-digit text is caught later by TryValidate.
    ''' </summary>
    Private Function AddNumberBox(ByVal left As Integer, ByVal top As Integer) As TextBox
        Dim newTextBox As New TextBox() With {
            .MaxLength = 3,
            .Size = New Drawing.Size(60, 26),
            .Location = New Drawing.Point(left, top - 2)
        }
        Me.Controls.Add(newTextBox)
        Return newTextBox
    End Function

    ''' <summary>
    ''' Each TNC's settings are read with its 1-based number. The Finally clears _isLoading even if
    ''' loading throws, so later switch changes still update the enabled states. The single
    ''' ApplyEnabledStates call afterward brings the whole panel in line with the loaded values.
    ''' </summary>
    Friend Sub LoadSettings()
        _isLoading = True
        Try
            For panelIndex As Integer = 0 To TncCount - 1
                Dim settings As TncSettings = TncSettings.Load(panelIndex + 1)
                _gateCheckBoxes(panelIndex).Checked = settings.RxGateEnabled
                _directOnlyCheckBoxes(panelIndex).Checked = settings.RxGateDirectOnly
                _allowTxCheckBoxes(panelIndex).Checked = settings.TxIGateAllowed
                ' The stored path is shown uppercased, the same case SanitizePath gives it on
                ' save.
                _viaPathComboBoxes(panelIndex).Text = settings.TxIGateViaPath.ToUpperInvariant()
                _requireDirectCheckBoxes(panelIndex).Checked = settings.TxIGateRequireDirectHeard
                _rate1TextBoxes(panelIndex).Text = settings.TxIGateRateLimit1Min.ToString(CultureInfo.InvariantCulture)
                _rate5TextBoxes(panelIndex).Text = settings.TxIGateRateLimit5Min.ToString(CultureInfo.InvariantCulture)
            Next
        Finally
            _isLoading = False
        End Try
        ApplyEnabledStates()
    End Sub

    ''' <summary>
    ''' Checks TNC 1 before TNC 2 and, within each, the via path, then the per-minute limit, then
    ''' the per-5-minute limit, stopping at the first failure and returning its message and control.
    ''' Disabled controls are checked too. On success, errorMessage and invalidControl are left as
    ''' the caller passed them.
    ''' </summary>
    Friend Function TryValidate(ByRef errorMessage As String, ByRef invalidControl As Control) As Boolean
        For panelIndex As Integer = 0 To TncCount - 1
            Dim tncText As String = "TNC " & (panelIndex + 1).ToString(CultureInfo.InvariantCulture)
            ' The path is sanitized first, so "wide1-1, wide2-1" is tested as "WIDE1-1,WIDE2-1"
            ' and passes; an empty path also passes because the pattern allows zero characters.
            If Not Options.IsValidPathCharacters(SanitizePath(_viaPathComboBoxes(panelIndex).Text)) Then
                errorMessage = "The RF path for iGated packets on " & tncText & " may only contain letters, numbers, commas, and hyphens." & vbCrLf & _
                               "Example: WIDE1-1 or WIDE1-1,WIDE2-1"
                invalidControl = _viaPathComboBoxes(panelIndex)
                Return False
            End If
            Dim rateBoxes() As TextBox = {_rate1TextBoxes(panelIndex), _rate5TextBoxes(panelIndex)}
            Dim rateLimitNames() As String = {"packets per minute", "packets per 5 minutes"}
            For limitIndex As Integer = 0 To rateBoxes.Length - 1
                Dim rateLimit As Integer
                ' NumberStyles.None accepts digits only after Trim removes surrounding whitespace:
                ' " 12 " gives 12 and passes, while "+5", "-5" and "1,000" fail to parse, and "0"
                ' parses but fails the lower bound.
                If Not Integer.TryParse(rateBoxes(limitIndex).Text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, rateLimit) OrElse _
                        rateLimit < 1 OrElse rateLimit > MaximumRateLimit Then
                    errorMessage = "The iGate rate limit (" & rateLimitNames(limitIndex) & ") on " & tncText & _
                                   " must be a whole number from 1 to " & MaximumRateLimit.ToString(CultureInfo.InvariantCulture) & "."
                    invalidControl = rateBoxes(limitIndex)
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Starts from each TNC's loaded settings and overwrites only the iGate fields, so other fields
    ''' in TncSettings keep their loaded values.
    ''' </summary>
    Friend Sub SaveSettings()
        For panelIndex As Integer = 0 To TncCount - 1
            Dim settings As TncSettings = TncSettings.Load(panelIndex + 1)
            settings.RxGateEnabled = _gateCheckBoxes(panelIndex).Checked
            settings.RxGateDirectOnly = _directOnlyCheckBoxes(panelIndex).Checked
            settings.TxIGateAllowed = _allowTxCheckBoxes(panelIndex).Checked
            settings.TxIGateViaPath = SanitizePath(_viaPathComboBoxes(panelIndex).Text)
            settings.TxIGateRequireDirectHeard = _requireDirectCheckBoxes(panelIndex).Checked
            ' Rate text that does not parse leaves the loaded value in place; no range check is
            ' made here, as bounds are enforced only by TryValidate.
            Dim rateLimit As Integer
            If Integer.TryParse(_rate1TextBoxes(panelIndex).Text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, rateLimit) Then
                settings.TxIGateRateLimit1Min = rateLimit
            End If
            If Integer.TryParse(_rate5TextBoxes(panelIndex).Text.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, rateLimit) Then
                settings.TxIGateRateLimit5Min = rateLimit
            End If
        Next
    End Sub

    ''' <summary>
    ''' Nothing becomes empty, spaces are removed and letters uppercased: "wide1-1, wide2-2" becomes
    ''' "WIDE1-1,WIDE2-2". Only the space character is removed, so a tab would remain and fail
    ''' IsValidPathCharacters.
    ''' </summary>
    Private Shared Function SanitizePath(ByVal text As String) As String
        Return (If(text Is Nothing, String.Empty, text)).Replace(" ", String.Empty).ToUpperInvariant()
    End Function

    ' Returns True when any enabled iGate switch is checked.
    Friend ReadOnly Property IsAnyIGateTicked As Boolean
        Get
            For panelIndex As Integer = 0 To TncCount - 1
                ' A checked switch that is disabled does not count: when a TNC is inactive, its
                ' ticked receive switch leaves the result False unless another enabled switch is
                ' checked.
                If (_gateCheckBoxes(panelIndex).Enabled AndAlso _gateCheckBoxes(panelIndex).Checked) OrElse _
                        (_allowTxCheckBoxes(panelIndex).Enabled AndAlso _allowTxCheckBoxes(panelIndex).Checked) Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' tncNumber is 1-based; values outside 1 to TncCount are ignored without error. The TNC name
    ''' becomes the header label's tooltip, with Nothing passed as an empty string.
    ''' </summary>
    Friend Sub SetTncState(ByVal tncNumber As Integer, ByVal isActive As Boolean, ByVal canTransmit As Boolean, ByVal tncName As String)
        If tncNumber < 1 OrElse tncNumber > TncCount Then
            Exit Sub
        End If
        Dim panelIndex As Integer = tncNumber - 1
        _isTncActive(panelIndex) = isActive
        _canTransmit(panelIndex) = canTransmit
        _toolTip.SetToolTip(_headerLabels(panelIndex), If(tncName, String.Empty))
        ApplyEnabledStates()
    End Sub

    Private Sub Switch_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' These events are ignored during LoadSettings, which recomputes once at the end.
        If Not _isLoading Then
            ApplyEnabledStates()
        End If
    End Sub

    ' Enables each TNC's controls from whether the TNC is active and can transmit,
    ' and from the state of its iGate switches.
    Private Sub ApplyEnabledStates()
        For panelIndex As Integer = 0 To TncCount - 1
            Dim tncActive As Boolean = _isTncActive(panelIndex)
            ' Transmitting needs both an active TNC and transmit ability. For example, a TNC that
            ' is active but cannot transmit keeps its receive switch enabled, while the transmit
            ' switch and the path, direct-heard and rate controls are all disabled even if the
            ' transmit switch is still checked.
            Dim tncTransmitActive As Boolean = _isTncActive(panelIndex) AndAlso _canTransmit(panelIndex)
            Dim txIGateEnabled As Boolean = tncTransmitActive AndAlso _allowTxCheckBoxes(panelIndex).Checked

            _gateCheckBoxes(panelIndex).Enabled = tncActive
            ' Only Enabled is changed, never Checked, so values behind a disabled switch are kept
            ' and still saved; the direct-only option follows the receive switch's checked state.
            _directOnlyCheckBoxes(panelIndex).Enabled = tncActive AndAlso _gateCheckBoxes(panelIndex).Checked
            _allowTxCheckBoxes(panelIndex).Enabled = tncTransmitActive
            _viaPathComboBoxes(panelIndex).Enabled = txIGateEnabled
            _requireDirectCheckBoxes(panelIndex).Enabled = txIGateEnabled
            _rate1TextBoxes(panelIndex).Enabled = txIGateEnabled
            _rate5TextBoxes(panelIndex).Enabled = txIGateEnabled
        Next
    End Sub
End Class
