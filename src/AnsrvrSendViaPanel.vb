Imports System.Drawing

''' <summary>
''' Holds the message-compose 'Send via' consignee choice as individual radio buttons
''' laid out inline. Each button carries a fixed purpose among the TNC / APRS-IS
''' consignees; the text and availability are set here with a BeaconDestination.
''' </summary>
Public NotInheritable Class AnsrvrSendViaPanel
    Inherits FlowLayoutPanel

    Private ReadOnly _sendViaLabel As New Label
    Private ReadOnly _tnc1Radio As New RadioButton
    Private ReadOnly _tnc2Radio As New RadioButton
    Private ReadOnly _aprsIsRadio As New RadioButton
    Private ReadOnly _noteLabel As New Label

    ''' <summary>
    ''' Set while the code itself changes the radios, so programmatic changes do not raise
    ''' SelectionChanged.
    ''' </summary>
    Private _isUpdating As Boolean

    Public Event SelectionChanged As EventHandler

    Public Sub New()
        MyBase.New()
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        WrapContents = True
        Anchor = AnchorStyles.Left Or AnchorStyles.Right
        Margin = New Padding(0)

        _sendViaLabel.Text = "Send via"
        _sendViaLabel.AutoSize = True
        _sendViaLabel.ForeColor = Color.DimGray
        _sendViaLabel.Margin = New Padding(0, ScaleForDpi(5), ScaleForDpi(6), 0)
        Controls.Add(_sendViaLabel)

        ' The radios share this panel as their parent, so WinForms keeps them mutually exclusive:
        ' checking one unchecks the others.
        Dim radios() As RadioButton = {_tnc1Radio, _tnc2Radio, _aprsIsRadio}
        For Each radio In radios
            radio.AutoSize = True
            radio.Margin = New Padding(0, ScaleForDpi(2), ScaleForDpi(10), ScaleForDpi(2))
            radio.UseVisualStyleBackColor = True
            AddHandler radio.CheckedChanged, AddressOf Choice_CheckedChanged
            Controls.Add(radio)
        Next

        _tnc1Radio.TabIndex = 0
        _tnc2Radio.TabIndex = 1
        _aprsIsRadio.TabIndex = 2
        _aprsIsRadio.Text = "APRS-IS"

        _noteLabel.Text = "No connection can send messages right now."
        _noteLabel.AutoSize = True
        _noteLabel.ForeColor = Color.DimGray
        _noteLabel.Margin = New Padding(0, ScaleForDpi(5), 0, 0)
        _noteLabel.Visible = False
        Controls.Add(_noteLabel)
    End Sub

    Private Function ScaleForDpi(value As Integer) As Integer
        ' A DeviceDpi of zero is treated as 96. For example, a 6px margin at 144 dpi becomes 9px.
        Dim dpi = If(ScreenDpi() > 0, ScreenDpi(), 96)
        Return CInt(Math.Round(value * dpi / 96.0))
    End Function

    Private Function GetButton(destination As BeaconDestination) As RadioButton
        ' Any value other than Tnc2 or AprsIs, including unexpected enum values, maps to the TNC 1
        ' button.
        Select Case destination
            Case BeaconDestination.Tnc2
                Return _tnc2Radio
            Case BeaconDestination.AprsIs
                Return _aprsIsRadio
            Case Else
                Return _tnc1Radio
        End Select
    End Function

    Public Sub SetChoice(destination As BeaconDestination, text As String, isShown As Boolean, isAvailable As Boolean)
        _isUpdating = True
        Try
            Dim radio = GetButton(destination)
            If radio.Text <> text Then radio.Text = text
            radio.Visible = isShown
            radio.Enabled = isAvailable
            ' An unavailable choice is unchecked so it cannot remain the selection. This runs
            ' inside the update guard, so no SelectionChanged is raised.
            If Not isAvailable AndAlso radio.Checked Then radio.Checked = False
        Finally
            _isUpdating = False
        End Try
    End Sub

    Public Sub SetNoteVisible(isVisible As Boolean)
        _noteLabel.Visible = isVisible
    End Sub

    Public Property SelectedDestination As BeaconDestination?
        Get
            ' A radio counts only if it is both checked and enabled, so a disabled button gives
            ' Nothing even if it is still checked.
            If _tnc1Radio.Checked AndAlso _tnc1Radio.Enabled Then Return BeaconDestination.Tnc1
            If _tnc2Radio.Checked AndAlso _tnc2Radio.Enabled Then Return BeaconDestination.Tnc2
            If _aprsIsRadio.Checked AndAlso _aprsIsRadio.Enabled Then Return BeaconDestination.AprsIs
            Return Nothing
        End Get
        Set(value As BeaconDestination?)
            _isUpdating = True
            Try
                ' Nothing or an unmatched value leaves every radio unchecked.
                _tnc1Radio.Checked = value.HasValue AndAlso value.Value = BeaconDestination.Tnc1
                _tnc2Radio.Checked = value.HasValue AndAlso value.Value = BeaconDestination.Tnc2
                _aprsIsRadio.Checked = value.HasValue AndAlso value.Value = BeaconDestination.AprsIs
            Finally
                _isUpdating = False
            End Try
        End Set
    End Property

    Private Sub Choice_CheckedChanged(sender As Object, e As EventArgs)
        ' CheckedChanged fires for the radio being unchecked as well as the one being checked.
        ' Reacting only to the newly checked radio raises one event per user change.
        If _isUpdating OrElse Not CType(sender, RadioButton).Checked Then Return
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
    End Sub

End Class
