Option Infer On
Option Strict On

Imports System.Text.RegularExpressions

''' <summary>
''' Self-contained chat panel for one ANSRVR group. Reusable control (not a
''' hard-coded TabPage) so the group becomes one tab among many on the
''' Phase-5 sidebar shell. Owns its own header, message thread, mute, and
''' bottom area (group send-via row + inline error + input + byte counter).
''' Shows that group's incoming and outgoing messages merged from the
''' server-agnostic stores (MessageStore.Ansrvr / MessageStore.Sent),
''' filtered by GroupName. The group-name prefix of a group send is
''' stripped for display - the bubble already implies the group name.
''' </summary>
Public NotInheritable Class AnsrvrGroupChatPanel
    Inherits Panel

    ''' <summary>
    ''' Header and input-row heights and the send-button width are in 96-DPI pixels, and ScaleForDpi
    ''' converts them to the panel's current DPI.
    ''' </summary>
    Private Const HeaderHeight As Integer = 54
    Private Const InputRowHeight As Integer = 56
    Private Const SendButtonWidth As Integer = 84
    ''' <summary>Newest messages kept in the thread view (see
    ''' <see cref="AnsrvrPrivateChatPanel"/>).</summary>
    Private Const MaximumDisplayedMessages As Integer = 500
    ''' <summary>
    ''' Group 1 is the group-name token, which holds no whitespace, and group 2 is everything after
    ''' the next space. Singleline lets "." cross line breaks. Example: "CQ HOTG hello there" gives
    ''' "HOTG" and "hello there".
    ''' </summary>
    Private Const SendCommandPattern As String = "^CQ (\S+) (.*)$"

    Private Shared ReadOnly ClrBottom As Color = Color.FromArgb(248, 249, 251)
    Private Shared ReadOnly ClrBorder As Color = Color.FromArgb(218, 221, 226)
    Private Shared ReadOnly ClrSend As Color = Color.FromArgb(0, 122, 204)
    Private Shared ReadOnly ClrSendHover As Color = Color.FromArgb(28, 151, 234)
    Private Shared ReadOnly ClrSendDisabled As Color = Color.FromArgb(160, 170, 182)

    ''' <summary>
    ''' A group send's command: "CQ GROUP rest-of-message". The caret is
    ''' anchored and the match runs under a timeout, so a pathological input
    ''' cannot stall the parse.
    ''' </summary>
    Private Shared ReadOnly _sendRegex As New Regex(
        SendCommandPattern,
        RegexOptions.Singleline Or RegexOptions.CultureInvariant,
        TimeSpan.FromMilliseconds(250))

    ''' <summary>
    ''' Handlers receive the trimmed input text and can set ErrorText on the arguments. A non-empty
    ''' ErrorText keeps the text in the box and shows the error under the send-via row.
    ''' </summary>
    Public Event SendRequested As EventHandler(Of SendRequestedEventArgs)
    ''' <summary>
    ''' Raised only when the user toggles the box, not when UpdateHeader syncs it from the group
    ''' record.
    ''' </summary>
    Public Event MuteChanged As EventHandler(Of Boolean)
    ''' <summary>
    ''' Carries the stored sent message with its full command body, not the prefix-stripped copy
    ''' shown in the thread.
    ''' </summary>
    Public Event ResendRequested As EventHandler(Of AprsMessage)

    ''' <summary>
    ''' Canonical group name. Message filtering, the empty-thread text and the byte budget all use
    ''' this form, and group comparisons ignore case.
    ''' </summary>
    Private ReadOnly _groupName As String
    ''' <summary>
    ''' Maps the Id of each display copy built in GetOutgoingMessages back to the stored sent
    ''' message, so a resend sends the original. It is cleared and rebuilt on every refresh.
    ''' </summary>
    Private ReadOnly _originalSent As New Dictionary(Of Guid, AprsMessage)
    ''' <summary>
    ''' Set while UpdateHeader writes the checkbox, so MuteBox_CheckedChanged does not echo that
    ''' change back as a user action.
    ''' </summary>
    Private _isUpdatingMute As Boolean

    Private ReadOnly _header As New Panel
    Private ReadOnly _detailsLabel As New Label
    Private ReadOnly _muteBox As New CheckBox

    Private ReadOnly _view As New MessageThreadView
    ' Right-click a message from somebody else to block them.
    Private ReadOnly _bubbleMenu As New ContextMenuStrip
    ''' <summary>
    ''' Its Tag holds the callsign picked at the last right-click, and BlocklistItem_Click reads it
    ''' back.
    ''' </summary>
    Private ReadOnly _blocklistItem As New ToolStripMenuItem

    ''' <summary>
    ''' Four stacked rows: send-via panel, hidden-by-default error line, fixed-height input row, and
    ''' byte counter.
    ''' </summary>
    Private ReadOnly _bottom As New TableLayoutPanel
    Private ReadOnly _sendVia As New AnsrvrSendViaPanel
    Private ReadOnly _errorLabel As New Label
    Private ReadOnly _inputRow As New TableLayoutPanel
    Private ReadOnly _inputBox As New TextBox
    Private ReadOnly _sendButton As New Button
    Private ReadOnly _countLabel As New Label
    ''' <summary>
    ''' One ToolTip component serves both the mute checkbox and the byte counter.
    ''' </summary>
    Private ReadOnly _countToolTip As New ToolTip

    ''' <summary>
    ''' The panel owns these fonts and releases them in Dispose.
    ''' </summary>
    Private ReadOnly _detailsFont As New Font("Segoe UI", 9.5!, FontStyle.Regular)
    Private ReadOnly _inputFont As New Font("Segoe UI", 10.5!, FontStyle.Regular)
    Private ReadOnly _sendFont As New Font("Segoe UI", 10.0!, FontStyle.Bold)

    ''' <summary>
    ''' The header and bottom are built before the view is configured. All three are added to
    ''' Controls only at the end.
    ''' </summary>
    Public Sub New(groupName As String)
        _groupName = AnsrvrProtocol.NormalizeGroupName(groupName)

        BackColor = ClrBottom
        Dock = DockStyle.Fill

        BuildHeader()
        BuildBottom()

        _view.Dock = DockStyle.Fill
        _view.ShowSenderNames = True
        _view.EmptyText = "No messages in " & _groupName & " yet." &
            Environment.NewLine & "Type one below and press Enter."
        AddHandler _view.ResendRequested, AddressOf View_ResendRequested
        _view.ShowSenderActions = True
        AddHandler _view.BlocklistRequested, AddressOf View_BlocklistRequested
        AddHandler _view.ReplyDirectRequested, AddressOf View_ReplyDirectRequested
        AddHandler _view.IncomingRightClicked, AddressOf View_IncomingRightClicked
        AddHandler _blocklistItem.Click, AddressOf BlocklistItem_Click
        _bubbleMenu.Items.Add(_blocklistItem)

        ' WinForms docks controls in reverse order of addition. The header docks to the top first,
        ' the bottom docks next, and the Fill view added first gets only the space left between
        ' them.
        Controls.Add(_view)
        Controls.Add(_bottom)
        Controls.Add(_header)
    End Sub

    ''' <summary>Group send-via orchestration row (TNC + port target).</summary>
    Public ReadOnly Property SendVia As AnsrvrSendViaPanel
        Get
            Return _sendVia
        End Get
    End Property

    ''' <summary>The group this panel serves (canonical form).</summary>
    Public ReadOnly Property GroupName As String
        Get
            Return _groupName
        End Get
    End Property

    Private Function ScaleForDpi(value As Integer) As Integer
        ' A DeviceDpi of zero falls back to 96, which means no scaling. Example: at 144 DPI,
        ' HeaderHeight 54 becomes 54 * 144 / 96 = 81.
        Dim currentDpi = If(ScreenDpi() > 0, ScreenDpi(), 96)
        Return CInt(value * currentDpi / 96.0)
    End Function

#Region "Visual Construction"

    Private Sub BuildHeader()
        _header.Dock = DockStyle.Top
        _header.Height = ScaleForDpi(HeaderHeight)
        _header.BackColor = Color.White
        _header.Padding = New Padding(ScaleForDpi(10), ScaleForDpi(4), ScaleForDpi(10), ScaleForDpi(4))
        AddHandler _header.Paint, AddressOf Header_Paint

        _muteBox.Text = "Mute"
        _muteBox.AutoSize = True
        _muteBox.Dock = DockStyle.Right
        _muteBox.TextAlign = ContentAlignment.MiddleLeft
        AddHandler _muteBox.CheckedChanged, AddressOf MuteBox_CheckedChanged
        _countToolTip.SetToolTip(_muteBox, "A muted group makes no sound and shows no toast or pop-up. " &
                                      "Its messages still appear here.")

        _detailsLabel.Dock = DockStyle.Fill
        _detailsLabel.Font = _detailsFont
        _detailsLabel.TextAlign = ContentAlignment.MiddleLeft
        _detailsLabel.AutoEllipsis = True

        _header.Controls.Add(_detailsLabel)
        ' Added after the label, the right-docked checkbox is laid out first, and the Fill label
        ' takes the remaining width.
        _header.Controls.Add(_muteBox)
    End Sub

    Private Sub BuildBottom()
        Dim bottomPadding = ScaleForDpi(10)

        _bottom.Dock = DockStyle.Bottom
        _bottom.AutoSize = True
        _bottom.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _bottom.BackColor = ClrBottom
        _bottom.ColumnCount = 1
        _bottom.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ' Vertical padding is half the horizontal padding: 10 and 5 pixels at 96 DPI.
        _bottom.Padding = New Padding(bottomPadding, bottomPadding \ 2, bottomPadding, bottomPadding \ 2)
        AddHandler _bottom.Paint, AddressOf Bottom_Paint

        _errorLabel.AutoSize = True
        _errorLabel.ForeColor = Color.Firebrick
        _errorLabel.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        _errorLabel.Margin = New Padding(0, 0, 0, ScaleForDpi(4))
        _errorLabel.Visible = False

        _inputRow.Dock = DockStyle.Fill
        _inputRow.ColumnCount = 2
        _inputRow.RowCount = 1
        _inputRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ' The send button keeps a fixed scaled width, and the input box takes the rest of the row.
        _inputRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, ScaleForDpi(SendButtonWidth)))
        _inputRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        _inputRow.Margin = New Padding(0, ScaleForDpi(2), 0, 0)

        _inputBox.Multiline = True
        _inputBox.WordWrap = True
        ' Enter reaches InputBox_KeyDown, which suppresses the newline and sends. Line breaks that
        ' arrive any other way are collapsed in InputBox_TextChanged.
        _inputBox.AcceptsReturn = True
        _inputBox.ScrollBars = ScrollBars.None
        _inputBox.Font = _inputFont
        _inputBox.Dock = DockStyle.Fill
        _inputBox.Margin = New Padding(0, 0, ScaleForDpi(8), 0)
        AddHandler _inputBox.KeyDown, AddressOf InputBox_KeyDown
        AddHandler _inputBox.TextChanged, AddressOf InputBox_TextChanged

        _sendButton.Text = "&Send"
        _sendButton.Font = _sendFont
        _sendButton.ForeColor = Color.White
        _sendButton.BackColor = ClrSend
        _sendButton.FlatStyle = FlatStyle.Flat
        _sendButton.FlatAppearance.BorderSize = 0
        _sendButton.FlatAppearance.MouseOverBackColor = ClrSendHover
        _sendButton.Dock = DockStyle.Fill
        _sendButton.Margin = New Padding(0)
        _sendButton.UseVisualStyleBackColor = False
        AddHandler _sendButton.Click, AddressOf SendButton_Click
        ' A flat button with UseVisualStyleBackColor off keeps its BackColor when disabled, so the
        ' colour is switched here to show the disabled state.
        AddHandler _sendButton.EnabledChanged, Sub(s, e)
                                                   _sendButton.BackColor = If(_sendButton.Enabled, ClrSend, ClrSendDisabled)
                                               End Sub

        _inputRow.Controls.Add(_inputBox, 0, 0)
        _inputRow.Controls.Add(_sendButton, 1, 0)

        _countLabel.AutoSize = True
        _countLabel.Anchor = AnchorStyles.Right
        _countLabel.ForeColor = Color.DimGray
        _countLabel.Margin = New Padding(0, ScaleForDpi(2), 0, 0)

        _bottom.RowCount = 4
        _bottom.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        _bottom.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' Only the input row has a fixed height. The AutoSize rows shrink to nothing when their
        ' content is hidden, as the error label is by default.
        _bottom.RowStyles.Add(New RowStyle(SizeType.Absolute, ScaleForDpi(InputRowHeight)))
        _bottom.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        _bottom.Controls.Add(_sendVia, 0, 0)
        _bottom.Controls.Add(_errorLabel, 0, 1)
        _bottom.Controls.Add(_inputRow, 0, 2)
        _bottom.Controls.Add(_countLabel, 0, 3)

        ' Fills the counter before any typing, so the budget shows as soon as the panel appears.
        UpdateCount()
    End Sub

    Private Sub Header_Paint(sender As Object, e As PaintEventArgs)
        Using pen As New Pen(ClrBorder)
            ' Drawn at Height - 1 so the separator stays inside the header's client area.
            e.Graphics.DrawLine(pen, 0, _header.Height - 1, _header.Width, _header.Height - 1)
        End Using
    End Sub

    Private Sub Bottom_Paint(sender As Object, e As PaintEventArgs)
        Using pen As New Pen(ClrBorder)
            ' Separator along the top edge of the bottom area, dividing it from the thread.
            e.Graphics.DrawLine(pen, 0, 0, _bottom.Width, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Child controls in Controls are disposed by the base class. The tooltip, context menu and
    ''' fonts are not children, so they are released here.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing Then
                _countToolTip.Dispose()
                _bubbleMenu.Dispose()
                _detailsFont.Dispose()
                _inputFont.Dispose()
                _sendFont.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Refresh the details line and mute state from the group record (name,
    ''' owner, description, member count, mute flag).
    ''' </summary>
    Public Sub UpdateHeader(group As AnsrvrGroup)
        Try
            ' A missing group record leaves the current header unchanged.
            If group Is Nothing Then Return

            Dim parts As New List(Of String)
            ' A member count of zero or less is shown as unknown, not as "0 members".
            parts.Add(If(group.MemberCount > 0,
                         group.MemberCount & " members",
                         "Members unknown"))
            If group.IsOwner Then parts.Add("you own it")
            ' In VB a Nothing description compares equal to String.Empty, so both are left out.
            If group.Description <> String.Empty Then parts.Add(group.Description)
            ' Example result: "HOTG  ·  12 members  ·  you own it".
            _detailsLabel.Text = _groupName & "  ·  " & String.Join("  ·  ", parts)

            _isUpdatingMute = True
            Try
                ' Assigns only on a real difference, so CheckedChanged is not raised for nothing.
                If _muteBox.Checked <> group.IsMuted Then _muteBox.Checked = group.IsMuted
            Finally
                _isUpdatingMute = False
            End Try
        Catch ex As Exception
            functions.Log("!!AnsrvrGroupChatPanel.UpdateHeader: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Enable/disable the send button and the message input.
    ''' </summary>
    Public Sub SetCanSend(canSend As Boolean)
        _sendButton.Enabled = canSend
        ' Disabling the input too means FocusInput will not move focus into it.
        _inputBox.Enabled = canSend
    End Sub

    ''' <summary>Focus the message input if it is enabled.</summary>
    Public Sub FocusInput()
        If _inputBox.Enabled Then _inputBox.Focus()
    End Sub

    ''' <summary>Count unread incoming messages in this group.</summary>
    Public Function GetUnreadCount() As Integer
        ' Messages from the server callsign are excluded by GetIncomingMessages, so server notices
        ' are never counted as unread.
        Return GetIncomingMessages().Where(Function(m) Not m.IsRead).Count
    End Function

    ''' <summary>Mark every incoming message in this group read and refresh the
    ''' message status label and the messaging window.</summary>
    Public Sub MarkRead()
        Dim unreadMessages = GetIncomingMessages().Where(Function(m) Not m.IsRead).ToList
        ' Nothing unread means no store write and no refresh of the status label or messaging
        ' window.
        If unreadMessages.Count = 0 Then Return
        ' The store is updated first, so the status label and the messaging window read the new
        ' read state when they refresh.
        MessageStore.MarkAllRead(unreadMessages)
        Main.UpdateMsgStatusLabel()
        MessagingForm.OnStoreChanged(MessageFolder.Ansrvr)
    End Sub

    ''' <summary>Reload this group's messages into the thread view from
    ''' MessageStore.Ansrvr / MessageStore.Sent, filtered by group name.</summary>
    Public Sub RefreshMessages()
        Try
            Dim incoming = GetIncomingMessages()
            Dim receipts = GetDeliveryReceipts()
            Dim outgoing = GetOutgoingMessages()

            Dim outgoingNotes As New Dictionary(Of Guid, String)
            Dim receiptedIds As New HashSet(Of Guid)
            ' Each send, oldest first, takes the earliest unused receipt timestamped at or after
            ' it. Example: sends at t=0 and t=60 with receipts at t=5 and t=70 pair up in order.
            ' With only a t=70 receipt, the first send takes it and the second gets no note.
            For Each msg In outgoing.OrderBy(Function(m) m.Timestamp)
                Dim confirmation = receipts.OrderBy(Function(r) r.Timestamp).
                    FirstOrDefault(Function(r) r.Timestamp >= msg.Timestamp AndAlso
                                               Not receiptedIds.Contains(r.Id))
                If confirmation IsNot Nothing Then
                    ' Marking the receipt used keeps it from annotating a later send too.
                    receiptedIds.Add(confirmation.Id)
                    ' The receipt's number is the member count. 0 gives "nobody received it", 1
                    ' gives "relayed to 1 member", and 3 gives "relayed to 3 members".
                    Dim count = AnsrvrProtocol.Parse(confirmation.Body, True).Number
                    outgoingNotes(msg.Id) = If(count = 0,
                        "nobody received it",
                        "relayed to " & count & If(count = 1, " member", " members"))
                End If
            Next
            ' Incoming and outgoing rows merge into one timeline. Only the newest
            ' MaximumDisplayedMessages are kept: with 620 rows, the oldest 120 are skipped.
            Dim combined = incoming.Concat(outgoing).OrderBy(Function(m) m.Timestamp).ToList
            If combined.Count > MaximumDisplayedMessages Then
                combined = combined.Skip(combined.Count - MaximumDisplayedMessages).ToList
            End If
            _view.SetOutgoingNotes(outgoingNotes)
            _view.SetMessages(combined)
        Catch ex As Exception
            ' A failure is logged and not rethrown.
            functions.Log("!!AnsrvrGroupChatPanel.RefreshMessages: " & ex.Message)
        End Try
    End Sub

    ''' <summary>True when the message belongs to this group.</summary>
    Private Function IsThisGroup(message As AprsMessage) As Boolean
        ' Ordinal, case-insensitive match against the canonical name.
        Return String.Equals(message.GroupName, _groupName, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetIncomingMessages() As List(Of AprsMessage)
        ' Group messages from the server callsign are left out here. GetDeliveryReceipts picks up
        ' the receipts among them.
        Return MessageStore.Ansrvr.Where(Function(m) IsThisGroup(m) AndAlso
                                                     Not AnsrvrProtocol.IsServerCallsign(m.FromCall)).ToList
    End Function

    ''' <summary>Delivery receipts the server echoed for this group's sends,
    ''' used to annotate the matching outgoing messages.</summary>
    Private Function GetDeliveryReceipts() As List(Of AprsMessage)
        ' Only server messages that parse as delivery receipts count. Other server traffic for the
        ' group appears in neither list.
        Return MessageStore.Ansrvr.Where(Function(m) IsThisGroup(m) AndAlso
                                          AnsrvrProtocol.IsServerCallsign(m.FromCall) AndAlso
                                          AnsrvrProtocol.Parse(m.Body, True).Kind = AnsrvrMessageKind.DeliveryReceipt).ToList
    End Function

    Private Function GetOutgoingMessages() As List(Of AprsMessage)
        ' Rebuild the clean-to-original map alongside the displayed rows.
        _originalSent.Clear()
        Dim outgoing As New List(Of AprsMessage)
        For Each msg In MessageStore.Sent
            ' Group sends are recognised by being addressed to the server callsign with a command
            ' body for this group.
            If Not AnsrvrProtocol.IsServerCallsign(msg.ToCall) Then Continue For
            Dim m As Match = Nothing
            Try
                m = _sendRegex.Match(msg.Body)
            Catch ex As RegexMatchTimeoutException
                ' A body whose match exceeds the 250 ms timeout is skipped, not shown.
                Continue For
            End Try
            If Not m.Success Then Continue For
            If Not String.Equals(m.Groups(1).Value, _groupName, StringComparison.OrdinalIgnoreCase) Then Continue For

            _originalSent(msg.Id) = msg
            ' The display copy keeps the original Id so View_ResendRequested can find the
            ' original. It shows only the message text, is always marked read and carries this
            ' panel's group name.
            outgoing.Add(New AprsMessage With {.Id = msg.Id,
                                               .Folder = msg.Folder,
                                               .FromCall = msg.FromCall,
                                               .ToCall = msg.ToCall,
                                               .Body = m.Groups(2).Value,
                                               .MsgNumber = msg.MsgNumber,
                                               .Timestamp = msg.Timestamp,
                                               .Via = msg.Via,
                                               .TncPort = msg.TncPort,
                                               .IsRead = True,
                                               .IsAcknowledged = msg.IsAcknowledged,
                                               .IsRejected = msg.IsRejected,
                                               .IsTimedOut = msg.IsTimedOut,
                                               .GroupName = _groupName})
        Next
        Return outgoing
    End Function

    Private Sub View_ResendRequested(sender As Object, message As AprsMessage)
        Dim original As AprsMessage = Nothing
        ' A resend for an Id not in the map, such as one from before the last refresh, is ignored.
        If _originalSent.TryGetValue(message.Id, original) Then
            RaiseEvent ResendRequested(Me, original)
        End If
    End Sub

    Private Sub View_ReplyDirectRequested(sender As Object, message As AprsMessage)
        ' Deferred with BeginInvoke so the direct-reply window opens after the view's event
        ' handler has returned.
        BeginInvoke(New Action(Sub() Main.OpenDirectReply(message)))
    End Sub

    Private Sub View_BlocklistRequested(sender As Object, message As AprsMessage)
        ' Also deferred, so the blocklist dialog opens after the view's event handler has
        ' returned.
        BeginInvoke(New Action(Sub() BlocklistActions.BlocklistSenders(FindForm(), {message.FromCall})))
    End Sub

    Private Sub View_IncomingRightClicked(sender As Object, message As AprsMessage, location As Point)
        Try
            Dim blockable = BlocklistActions.GetBlockableCallsigns({message.FromCall})
            ' No menu appears when the sender cannot be blocked.
            If blockable.Count = 0 Then Return
            _blocklistItem.Text = "Block " & blockable(0) & "..."
            _blocklistItem.Tag = blockable(0)
            ' The location is relative to the thread view, which is why the menu is shown against
            ' _view.
            _bubbleMenu.Show(_view, location)
        Catch ex As Exception
            functions.Log("!!AnsrvrGroupChatPanel.View_IncomingRightClicked: " & ex.Message)
        End Try
    End Sub

    Private Sub BlocklistItem_Click(sender As Object, e As EventArgs)
        Dim callsign = TryCast(_blocklistItem.Tag, String)
        ' Uses the callsign stored at the last right-click. A non-string Tag blocks nothing.
        If callsign IsNot Nothing Then BlocklistActions.BlocklistSenders(FindForm(), {callsign})
    End Sub

    ''' <summary>
    ''' Bytes remaining for the message portion of a send. The send command's
    ''' group-name prefix takes part of the 67-byte limit, so the budget is
    ''' the limit less the prefix's length.
    ''' </summary>
    Private Function GetTextByteLimit() As Integer
        ' The prefix is measured with the same byte counter as the input. Example: if the
        ' empty-text command for the group takes 8 bytes, 59 remain for the message.
        Return 67 - Main.GetMessageByteCount(AnsrvrProtocol.BuildSendCommand(_groupName, String.Empty))
    End Function

#End Region

#Region "Input Handlers"

    Private Sub InputBox_KeyDown(sender As Object, e As KeyEventArgs)
        ' Enter sends, with or without Shift. Suppressing the key press keeps the newline out of
        ' the box.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            SendCurrentText()
            Return
        End If
        ' Ctrl+A selects the whole text, and the key press is suppressed so it goes no further.
        If e.KeyCode = Keys.A AndAlso e.Control Then
            e.SuppressKeyPress = True
            _inputBox.SelectAll()
        End If
    End Sub

    Private Sub InputBox_TextChanged(sender As Object, e As EventArgs)
        ' Any edit hides the error from the last failed send.
        _errorLabel.Visible = False

        ' Collapse typed line breaks (plain typing or a paste) to single spaces:
        ' the Enter key already sends the message, so the compose box stays
        ' single-line and a paste becomes one message.
        If _inputBox.Text.IndexOfAny({ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Dim caret = _inputBox.SelectionStart
            ' Setting Text raises TextChanged again. That pass finds no line breaks, so it does
            ' not loop, and it still runs the byte check below.
            _inputBox.Text = _inputBox.Text.Replace(ControlChars.CrLf, " ").
                                            Replace(ControlChars.Cr, " ").
                                            Replace(ControlChars.Lf, " ")
            ' The caret is clamped because CR LF collapses to one space and the text can get
            ' shorter.
            _inputBox.SelectionStart = Math.Min(caret, _inputBox.TextLength)
        End If

        Dim limit = GetTextByteLimit()
        If Main.GetMessageByteCount(_inputBox.Text) > limit Then
            Dim caret = _inputBox.SelectionStart
            ' Trimming also raises TextChanged again, and the shortened text then passes the
            ' check. The caret is clamped to the new length.
            _inputBox.Text = Main.TrimToByteLimit(_inputBox.Text, limit)
            _inputBox.SelectionStart = Math.Min(caret, _inputBox.TextLength)
        End If
        UpdateCount()
    End Sub

    Private Sub UpdateCount()
        ' Goes negative only if the text is over the budget. InputBox_TextChanged trims such text
        ' before calling here.
        Dim bytesLeft = GetTextByteLimit() - Main.GetMessageByteCount(_inputBox.Text)
        _countLabel.Text = bytesLeft & " bytes left (the group name uses part of the 67)"
        _countToolTip.SetToolTip(_countLabel,
            "An APRS message has room for 67 bytes. Letters A-Z and digits " &
            "take 1 byte, accented letters 2, Chinese characters 3 and emoji 4, " &
            "so a message with those holds fewer characters.")
    End Sub

    Private Sub SendButton_Click(sender As Object, e As EventArgs)
        SendCurrentText()
    End Sub

    Private Sub SendCurrentText()
        Try
            ' The text is trimmed before sending, and input that is empty or only whitespace sends
            ' nothing.
            Dim text = _inputBox.Text.Trim
            If text = String.Empty Then Return

            Dim args As New SendRequestedEventArgs(text)
            ' Handlers run synchronously, so ErrorText is final when RaiseEvent returns.
            RaiseEvent SendRequested(Me, args)

            If args.ErrorText <> String.Empty Then
                _errorLabel.Text = args.ErrorText
                _errorLabel.Visible = True
                Return
            End If

            ' Clearing raises TextChanged, which resets the counter to the full budget.
            _inputBox.Clear()
            _inputBox.Focus()
        Catch ex As Exception
            functions.Log("!!AnsrvrGroupChatPanel.SendCurrentText: " & ex.Message)
        End Try
    End Sub

    Private Sub MuteBox_CheckedChanged(sender As Object, e As EventArgs)
        ' Skipped while UpdateHeader is writing the checkbox.
        If _isUpdatingMute Then Return
        RaiseEvent MuteChanged(Me, _muteBox.Checked)
    End Sub

#End Region

    ''' <summary>
    ''' Carries the text out to the SendRequested handler and brings ErrorText back to
    ''' SendCurrentText.
    ''' </summary>
    Public NotInheritable Class SendRequestedEventArgs
        Inherits EventArgs

        Public ReadOnly Property Text As String
        ''' <summary>
        ''' Left empty by a handler to signal success. Any other value is shown to the user.
        ''' </summary>
        Public Property ErrorText As String = String.Empty

        Public Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

End Class
