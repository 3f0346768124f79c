Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A dialog to add or edit entries in the APRS messaging block list.
''' <para>
''' A call sign is entered with or without its SSID, for example '<b>N0CALL</b>' or
''' '<b>N0CALL-7</b>', and the entry applies either to that exact call sign or to every
''' station (all SSIDs) of its base call sign. Call signs already picked elsewhere can be
''' passed in instead; they are then listed in the dialog rather than typed.
''' </para>
''' <para>
''' Messages already received from the blocked stations can also be moved to Deleted Items.
''' </para>
''' <para>
''' Call signs that cannot be blocked are refused. If any gateway stations are being
''' blocked, a warning asks for confirmation; if it is declined, the dialog stays open.
''' </para>
''' </summary>
Public Class BlocklistEntryDialog

    ' the width of the note box and label widths, measured at 96 dpi
    Private Const TextWidth As Integer = 380

    ' the most call signs listed in the dialog before cutting to 'and N more',
    ' so that the text cannot run off the screen
    Private Const MaximumListedCallsigns As Integer = 8

    ' the call signs being blocked, if they were picked beforehand; otherwise nothing
    Private ReadOnly _pickedCallsigns As List(Of String)

    ''' <summary>
    ''' Block the call signs in pickedCallsigns. There is no call sign box;
    ''' they are displayed in the dialog label
    ''' </summary>
    Public Sub New(pickedCallsigns As List(Of String))
        ' The picked list is kept as it was given. Callsigns returns this same list without
        ' normalizing it.
        _pickedCallsigns = pickedCallsigns
        BuildLayout("Blocklist", "Blocklist")
        ' For picked call signs, moving their existing messages to Deleted Items is on by default.
        _moveBox.Checked = True
        UpdateChoiceText()
    End Sub

    ''' <summary>
    ''' Create a new entry, or edit an existing one; Nothing to add a new entry
    ''' </summary>
    Public Sub New(existing As BlocklistEntry)
        _pickedCallsigns = Nothing
        ' The window title and the OK button text depend on whether an entry is being added or
        ' edited.
        BuildLayout(If(existing Is Nothing, "Add to Block List", "Edit Block List Entry"), If(existing Is Nothing, "Add", "Save"))
        If existing IsNot Nothing Then
            _callsignBox.Text = existing.Callsign
            ' Both radio buttons are set explicitly because BuildLayout already checked the exact
            ' option.
            _allSsidsRadio.Checked = existing.IsAllSsids
            _exactRadio.Checked = (existing.IsAllSsids = False)
            _noteBox.Text = existing.Note
        End If
        ' The move option starts checked only when adding. When editing, it starts unchecked.
        _moveBox.Checked = (existing Is Nothing)
        ' Sets the radio texts even when no call sign text was assigned, as for a new entry.
        UpdateChoiceText()
    End Sub

    ' the call signs being blocked
    Public ReadOnly Property Callsigns As List(Of String)
        Get
            If _pickedCallsigns IsNot Nothing Then Return _pickedCallsigns
            ' When typed, this is always a one-item list holding the normalized box text, which
            ' may be an empty string.
            Return New List(Of String) From {BlocklistService.Normalize(_callsignBox.Text)}
        End Get
    End Property

    Public ReadOnly Property IsAllSsids As Boolean
        Get
            ' Exact blocking is the other radio button in the same container, so it is simply not
            ' IsAllSsids.
            Return _allSsidsRadio.Checked
        End Get
    End Property

    Public ReadOnly Property IsMovingMessages As Boolean
        Get
            Return _moveBox.Checked
        End Get
    End Property

    Public ReadOnly Property Note As String
        Get
            ' The note is trimmed of surrounding spaces. The box limits it to 100 characters.
            Return _noteBox.Text.Trim()
        End Get
    End Property

#Region "Layout"

    Private Function ScaleForDpi(value As Integer) As Integer
        Dim dpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)
        Return CInt(value * dpi / 96.0)
    End Function

    Private Sub BuildLayout(title As String, okText As String)

        Text = title
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Font = SystemFonts.MessageBoxFont
        Icon = My.Forms.Main.Icon

        ' grow to fit the content
        AutoSize = True
        ' GrowAndShrink makes the fixed dialog size itself to the table's content.
        AutoSizeMode = AutoSizeMode.GrowAndShrink

        Dim rootTable As New TableLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .Padding = New Padding(ScaleForDpi(14))
        }

        ' call sign or "these call signs will be no longer received" question
        If _pickedCallsigns Is Nothing Then
            rootTable.Controls.Add(MakeLabel("Call sign (for example N0CALL-7):"))
            ' Typed letters become upper case, and input stops at 15 characters.
            _callsignBox.CharacterCasing = CharacterCasing.Upper
            _callsignBox.MaxLength = 15
            _callsignBox.Width = ScaleForDpi(180)
            ' The radio texts follow the call sign as it is typed.
            AddHandler _callsignBox.TextChanged, Sub(s, e) UpdateChoiceText()
            rootTable.Controls.Add(_callsignBox)
        Else
            ' list the call signs, cut off if there are many
            Dim callsignList As String = String.Join(", ", _pickedCallsigns.Take(MaximumListedCallsigns))
            ' For example, with 10 picked call signs the first 8 are joined, then " and 2 more" is
            ' appended.
            If _pickedCallsigns.Count > MaximumListedCallsigns Then
                callsignList &= " and " & (_pickedCallsigns.Count - MaximumListedCallsigns) & " more"
            End If
            rootTable.Controls.Add(MakeLabel("You will no longer receive messages, bulletins or group chat from " & callsignList & "."))
        End If

        _exactRadio.AutoSize = True
        _exactRadio.Checked = True
        ' UseMnemonic is off so that an ampersand in the text is shown as typed, not as an access
        ' key. The radio text includes the call sign.
        _exactRadio.UseMnemonic = False
        _exactRadio.Margin = New Padding(0, ScaleForDpi(10), 0, 0)
        _allSsidsRadio.AutoSize = True
        _allSsidsRadio.UseMnemonic = False
        rootTable.Controls.Add(_exactRadio)
        rootTable.Controls.Add(_allSsidsRadio)

        _moveBox.Text = "Also move their messages already received to Deleted Items"
        _moveBox.AutoSize = True
        _moveBox.Margin = New Padding(0, ScaleForDpi(10), 0, ScaleForDpi(10))
        rootTable.Controls.Add(_moveBox)

        ' just a note about who/why
        rootTable.Controls.Add(MakeLabel("Note (optional):"))
        _noteBox.MaxLength = 100
        _noteBox.Width = ScaleForDpi(TextWidth)
        rootTable.Controls.Add(_noteBox)

        _okButton.Text = okText
        _okButton.AutoSize = True
        AddHandler _okButton.Click, AddressOf OnOkClick
        _cancelButton.Text = "Cancel"
        _cancelButton.AutoSize = True
        ' Cancel closes the dialog by its DialogResult. OK has no DialogResult, so OnOkClick
        ' decides whether the dialog closes.
        _cancelButton.DialogResult = DialogResult.Cancel

        ' With RightToLeft flow, Cancel (added first) sits at the right and OK sits to its left.
        Dim buttonPanel As New FlowLayoutPanel With {
            .AutoSize = True,
            .FlowDirection = FlowDirection.RightToLeft,
            .Anchor = AnchorStyles.Right,
            .Margin = New Padding(0, ScaleForDpi(12), 0, 0)
        }
        buttonPanel.Controls.Add(_cancelButton)
        buttonPanel.Controls.Add(_okButton)
        rootTable.Controls.Add(buttonPanel)
        Controls.Add(rootTable)
        ' Enter runs the OnOkClick checks, and Escape cancels.
        AcceptButton = _okButton
        CancelButton = _cancelButton

    End Sub

    Private Function MakeLabel(labelText As String) As Label
        Return New Label With {
            .Text = labelText,
            .AutoSize = True,
            .UseMnemonic = False,
            .MaximumSize = New Size(ScaleForDpi(TextWidth), 0),
            .Margin = New Padding(0, 0, 0, ScaleForDpi(4))
        }
    End Function

    ' the radio button tells you what it does
    Private Sub UpdateChoiceText()
        ' Reads Callsigns, so in typed mode this is the normalized box text.
        Dim currentCallsigns As List(Of String) = Me.Callsigns
        If currentCallsigns.Count > 1 Then
            _exactRadio.Text = "Only these exact call signs"
            _allSsidsRadio.Text = "Every station (all SSIDs) of these call signs"
        ElseIf currentCallsigns(0) = String.Empty Then
            _exactRadio.Text = "Only this exact call sign"
            _allSsidsRadio.Text = "Every station (all SSIDs) of this call sign"
        Else
            ' This shows the call sign as entered, for example "Only N0CALL-7", and shows the
            ' all-SSIDs option with the base call sign from BlocklistService.GetBaseCallsign.
            _exactRadio.Text = "Only " & currentCallsigns(0)
            _allSsidsRadio.Text = "Every station of " & BlocklistService.GetBaseCallsign(currentCallsigns(0)) & " (all SSIDs)"
        End If
    End Sub

    Private Sub OnOkClick(sender As Object, e As EventArgs)

        ' first, refuse any call sign that cannot be blocked
        For Each callsign As String In Me.Callsigns
            ' An empty reason means the call sign may be blocked. The first refusal is shown and
            ' the dialog stays open, skipping the gateway check.
            Dim reason As String = BlocklistService.GetRefusalReason(callsign)
            If reason <> String.Empty Then
                ' refuse the submission
                MessageBox.Show(Me, reason, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
        Next callsign

        ' then confirm blocking any gateways
        Dim gateways As List(Of String) = Me.Callsigns.Where(Function(c) BlocklistService.IsGateway(c)).ToList()
        If gateways.Count > 0 Then
            Dim question As String = String.Join(", ", gateways) &
                " is a gateway. Blocking it stops all mail or text messages that come through it, from everyone." &
                vbNewLine & vbNewLine & "Block it anyway?"
            ' The default button is No, so pressing Enter does not confirm blocking a gateway.
            ' Declining keeps the dialog open.
            If MessageBox.Show(Me, question, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        End If

        ' Reached only when no call sign was refused and any gateway warning was accepted.
        DialogResult = DialogResult.OK
        Close()

    End Sub

#End Region

End Class
