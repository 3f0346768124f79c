Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D

''' <summary>
''' Read-only chat-style transcript view for one peer conversation.
''' Renders a list of AprsMessage objects as incoming/outgoing bubbles with
''' a centered date line between days. Everything is painted by the control
''' itself (no per-row Controls are created).
''' For outgoing bubbles that timed out, a clickable Re-send link is drawn
''' after the meta line and raises ResendRequested.
''' Public members:
''' SetMessages         - chronological list to render
''' EmptyText           - shown verbatim when there are no messages
''' </summary>
Public Class MessageThreadView
    Inherits Panel

    ''' <summary>
    ''' Raised by a left click on the Re-send link. Only outgoing bubbles whose status resolved to
    ''' timed out get that link. The argument is the same message object that was passed in through
    ''' SetMessages.
    ''' </summary>
    Public Event ResendRequested(sender As Object, message As AprsMessage)
    ''' <summary>
    ''' Raised by a left click on Reply Direct. That link is laid out only while ShowSenderActions
    ''' is True, and only on incoming bubbles whose FromCall is not a server callsign.
    ''' </summary>
    Public Event ReplyDirectRequested(sender As Object, message As AprsMessage)
    ''' <summary>
    ''' Raised by a left click on Block Station. That link needs the Reply Direct conditions, and
    ''' BlocklistActions.CanBlocklistAny must also accept the sender at the time the layout is
    ''' built.
    ''' </summary>
    Public Event BlocklistRequested(sender As Object, message As AprsMessage)
    ''' <summary>
    ''' Raised by a right click anywhere inside an incoming bubble. The location is in client
    ''' coordinates, the same ones the mouse event supplied.
    ''' </summary>
    Public Event IncomingRightClicked(sender As Object, message As AprsMessage, location As Point)

    ' When True, "Reply Direct" and "Block Station" action links are drawn below
    ' the meta line on incoming bubbles that are not from the server.
    Public Property ShowSenderActions As Boolean = False

    ' When True, the sender callsign is shown above the body of incoming bubbles.
    Public Property ShowSenderNames As Boolean
        Get
            Return _isShowingSenderNames
        End Get
        Set(value As Boolean)
            ' Only stores the flag and neither rebuilds nor invalidates, so the change appears
            ' after the next SetMessages or resize.
            _isShowingSenderNames = value
        End Set
    End Property

    ' Optional outgoing-bubble note text keyed by message Id.
    Private _outgoingNotes As IDictionary(Of Guid, String) = Nothing
    ' Sets the message Id → note mappings used for outgoing bubbles.
    Public Sub SetOutgoingNotes(notes As IDictionary(Of Guid, String))
        ' Keeps the reference it is given, not a copy. Notes are read only in RebuildLayout, so
        ' changes show after the next SetMessages or resize.
        _outgoingNotes = notes
    End Sub

    ' ========== colors / per-sender colors ==========

    ' Palette used to color-code group-chat sender callsigns so each OM is
    ' immediately recognizable. Colors are chosen so they stay readable on
    ' the near-white incoming-bubble background.
    Private Shared ReadOnly SenderColors As Color() = {
        Color.FromArgb(192, 57, 43),
        Color.FromArgb(39, 120, 60),
        Color.FromArgb(142, 68, 173),
        Color.FromArgb(211, 84, 0),
        Color.FromArgb(22, 120, 140),
        Color.FromArgb(165, 105, 20),
        Color.FromArgb(52, 73, 170),
        Color.FromArgb(150, 40, 100)
    }

    ' Deterministic hash → palette slot so each callsign always gets the
    ' same color without storing per-peer state.
    Private Shared Function GetSenderColor(callsign As String) As Color
        ' Example: for "A", hash = 0 * 31 + 65 = 65, and 65 Mod 8 = 1 selects the second palette
        ' colour. Case is folded first, so "a" and "A" share a colour, and a Nothing callsign
        ' hashes to 0 and gets the first colour.
        Dim hash As Integer = 0
        Dim upper As String = If(callsign, String.Empty).ToUpperInvariant()
        For Each c As Char In upper
            ' The mask keeps hash at or below &H7FFFFF before the next step. Then hash * 31 +
            ' AscW(c) stays far below Integer.MaxValue, so the loop never overflows and the hash
            ' stays non-negative for Mod.
            hash = CInt((hash * 31 + AscW(c)) And &H7FFFFF)
        Next
        ' A non-negative hash Mod the palette length always gives a valid index, whatever the
        ' callsign length.
        Return SenderColors(hash Mod SenderColors.Length)
    End Function

    ''' <summary>
    ''' Also assigned to BackColor in the constructor, so the panel erases to this colour behind the
    ''' painted bubbles.
    ''' </summary>
    Private Shared ReadOnly ClrBackground As Color = Color.FromArgb(240, 242, 245)
    Private Shared ReadOnly ClrIncomingBubble As Color = Color.White
    Private Shared ReadOnly ClrIncomingBorder As Color = Color.FromArgb(218, 221, 226)
    Private Shared ReadOnly ClrIncomingText As Color = Color.FromArgb(30, 30, 35)
    Private Shared ReadOnly ClrIncomingMeta As Color = Color.FromArgb(120, 124, 132)
    Private Shared ReadOnly ClrOutgoingBubble As Color = Color.FromArgb(0, 122, 204)
    Private Shared ReadOnly ClrOutgoingText As Color = Color.White
    Private Shared ReadOnly ClrOutgoingMeta As Color = Color.FromArgb(205, 228, 248)
    ''' <summary>
    ''' Shared by the meta line of outgoing problem bubbles and the Re-send link, so both contrast
    ''' with the blue outgoing fill.
    ''' </summary>
    Private Shared ReadOnly ClrProblemMeta As Color = Color.FromArgb(255, 214, 120)
    Private Shared ReadOnly ClrReplyAction As Color = Color.FromArgb(0, 102, 180)
    Private Shared ReadOnly ClrBlocklistAction As Color = Color.FromArgb(178, 52, 52)
    Private Shared ReadOnly ClrDateText As Color = Color.FromArgb(120, 124, 132)
    Private Shared ReadOnly ClrEmptyText As Color = Color.FromArgb(140, 144, 152)

    ' ========== dimensions (designer points, scaled per-DPI at layout time) ==========

    Private Const OuterPadding As Integer = 12
    ''' <summary>
    ''' Every dimension constant is passed through ScaleForDpi before use. Raw values are never
    ''' mixed with scaled ones.
    ''' </summary>
    Private Const BubblePaddingX As Integer = 11
    Private Const BubblePaddingY As Integer = 7
    Private Const BubbleGap As Integer = 8
    Private Const BubbleCornerRadius As Integer = 12
    ''' <summary>
    ''' Reused as the vertical gap after the sender line, between body and meta line, and between
    ''' the meta line and the action row.
    ''' </summary>
    Private Const TextToMetaGap As Integer = 3
    ''' <summary>
    ''' Full height reserved above a bubble that starts a new day. The date text is centred inside
    ''' it.
    ''' </summary>
    Private Const DateLineHeight As Integer = 30
    Private Const MinimumBubbleWidth As Integer = 120
    ''' <summary>
    ''' Applied to the content width before bubble padding is subtracted. The result caps how wide
    ''' the wrapped body may grow.
    ''' </summary>
    Private Const MaximumBubbleWidthPercent As Double = 0.78 ' keep bubbles readable in wide panels

    ''' <summary>
    ''' Measured and drawn with a leading space, so the link sits one space after the meta text.
    ''' </summary>
    Private Const ResendLinkText As String = "Re-send"
    Private Const ReplyDirectText As String = "Reply Direct"
    Private Const BlocklistText As String = "Block Station"
    ''' <summary>
    ''' Separates the meta-line parts and the appended outgoing note, and is also drawn between
    ''' Reply Direct and Block Station.
    ''' </summary>
    Private Const ActionSeparatorText As String = "  ·  "

    ''' <summary>
    ''' Used both to measure and to draw the body, so the word wrapping measured in RebuildLayout
    ''' matches what OnPaint draws.
    ''' </summary>
    Private Const BodyFlags As TextFormatFlags =
        TextFormatFlags.NoPrefix Or TextFormatFlags.TextBoxControl Or TextFormatFlags.WordBreak
    ''' <summary>
    ''' NoPadding removes TextRenderer's side margins. That lets the meta text and the Re-send link,
    ''' and the three action pieces, sit exactly edge to edge.
    ''' </summary>
    Private Const LineFlags As TextFormatFlags =
        TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding

    ' ========== state ==========

    Private ReadOnly _messages As New List(Of AprsMessage)
    ''' <summary>
    ''' Parallel to _messages and in the same order, with y increasing. It is cleared and refilled
    ''' as a whole by RebuildLayout, and both painting and all hit tests read it.
    ''' </summary>
    Private ReadOnly _layouts As New List(Of BubbleLayout)
    ''' <summary>
    ''' Total content height in unscrolled pixels, including the top and bottom padding. Scrolling
    ''' and the at-bottom test both depend on it.
    ''' </summary>
    Private _contentHeight As Integer
    Private _emptyText As String = String.Empty

    ' ========== fonts ==========

    Private ReadOnly _bodyFont As New Font("Segoe UI", 10.0F, FontStyle.Regular)
    ''' <summary>
    ''' Every font here is created once and owned by the control; Dispose releases them all.
    ''' </summary>
    Private ReadOnly _metaFont As New Font("Segoe UI", 8.0F, FontStyle.Regular)
    Private ReadOnly _linkFont As New Font("Segoe UI", 8.0F, FontStyle.Bold Or FontStyle.Underline)
    Private ReadOnly _actionFont As New Font("Segoe UI", 8.0F, FontStyle.Bold)
    Private ReadOnly _dateFont As New Font("Segoe UI", 8.0F, FontStyle.Bold)
    Private ReadOnly _emptyFont As New Font("Segoe UI", 9.5F, FontStyle.Regular)
    Private ReadOnly _senderFont As New Font("Segoe UI", 8.5F, FontStyle.Bold)
    Private _isShowingSenderNames As Boolean = False

    ' ========== layout model ==========

    Private NotInheritable Class BubbleLayout
        ''' <summary>
        ''' All rectangles in this class are in content coordinates, before scrolling. Offset adds
        ''' AutoScrollPosition.Y to get client coordinates. An empty rectangle means that element is
        ''' not present.
        ''' </summary>
        Public Property Message As AprsMessage
        ' Display body with any ANSRVR group prefix stripped.
        Public Property DisplayBody As String = String.Empty
        Public Property IsOutgoing As Boolean
        Public Property DateText As String = String.Empty
        ''' <summary>
        ''' Left empty when the message falls on the same day as the one before it.
        ''' </summary>
        Public Property DateBounds As Rectangle
        Public Property Bubble As Rectangle
        Public Property TextBounds As Rectangle
        Public Property MetaText As String
        Public Property MetaBounds As Rectangle
        Public Property IsProblem As Boolean
        ''' <summary>
        ''' Empty unless the message timed out. Painting and FindResendLink both test IsEmpty to
        ''' decide whether the link exists.
        ''' </summary>
        Public Property ResendBounds As Rectangle
        Public Property ReplyDirectBounds As Rectangle
        Public Property ActionSeparatorBounds As Rectangle
        Public Property BlocklistBounds As Rectangle
        ' Group-chat sender display: name rendered above body text.
        Public Property SenderText As String = String.Empty
        Public Property SenderBounds As Rectangle
        Public Property SenderColor As Color
    End Class

    ' ========== construction ==========

    Public Sub New()
        MyBase.New()
        ' UserPaint with AllPaintingInWmPaint and double buffering means the whole view is drawn
        ' in OnPaint without flicker. ResizeRedraw repaints the full area on resize.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint _
                 Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        BackColor = ClrBackground
        ' The scroll range comes from AutoScrollMinSize, which RebuildLayout sets, because the
        ' panel has no child controls to size it.
        AutoScroll = True
    End Sub

    ' ========== public api ==========

    Public Property EmptyText As String
        Get
            Return _emptyText
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so OnPaint never receives Nothing.
            _emptyText = If(value, String.Empty)
            ' A repaint is enough here, because empty text is drawn straight into the client
            ' rectangle and does not depend on the layout.
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Replaces the rendered transcript and rebuilds the full layout.
    ''' </summary>
    Public Sub SetMessages(messages As IList(Of AprsMessage))
        Try
            ' A previously empty list counts as the initial load, so the first batch always ends
            ' scrolled to the newest message.
            Dim initialLoad As Boolean = (_messages.Count = 0)
            ' Must run before RebuildLayout, because the test uses the old _contentHeight and the
            ' current scroll position.
            Dim wasAtBottom As Boolean = IsScrolledToEnd()
            ' Snapshot the last message before rebuilding so we can detect new
            ' outgoing messages and scroll to reveal the sent confirmation.
            Dim prevLast As AprsMessage = If(_messages.Count > 0, _messages(_messages.Count - 1), Nothing)
            _messages.Clear()
            If messages IsNot Nothing Then _messages.AddRange(messages)
            Dim newLast As AprsMessage = If(_messages.Count > 0, _messages(_messages.Count - 1), Nothing)
            ' IsNot compares references. If the caller passes the same last instance again, it is
            ' not treated as new, even when its status changed.
            Dim hasNewOutgoing As Boolean =
                (newLast IsNot Nothing AndAlso newLast IsNot prevLast AndAlso
                 newLast.Folder = MessageFolder.Sent)
            RebuildLayout()
            ' Auto-scrolls on first load, when the user was already at the bottom, or when a new
            ' sent message arrived. Otherwise the reading position is kept.
            If initialLoad OrElse wasAtBottom OrElse hasNewOutgoing Then ScrollToEnd()
            Invalidate()
        Catch ex As Exception
            ' Failures are logged and swallowed, so the control can be left with the new messages
            ' but an older layout.
            Log("!!MessageThreadView.SetMessages: " & ex.Message)
        End Try
    End Sub

    Public Sub ScrollToEnd()
        ' The setter takes a positive offset, while the getter returns it negated. Example: with
        ' 1000 content and 400 client height, the view scrolls to 600. Shorter content clamps to
        ' 0.
        AutoScrollPosition = New Point(0, Math.Max(0, _contentHeight - ClientSize.Height))
    End Sub

    Private Function IsScrolledToEnd() As Boolean
        ' -AutoScrollPosition.Y is the current scroll offset. Example: offset 600 + client 400 =
        ' 1000, and 1000 >= 1000 - 8 counts as the end. The one-gap tolerance absorbs small
        ' rounding differences.
        Return (-AutoScrollPosition.Y + ClientSize.Height >= _contentHeight - ScaleForDpi(BubbleGap))
    End Function

    ' ========== private helpers - rendering scale ==========

    Private Function ScaleForDpi(value As Integer) As Integer
        ' DeviceDpi is the DPI of the control's current monitor. A non-positive value falls back
        ' to 96, the 100% baseline.
        Dim dpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)
        ' Example: at 144 DPI, OuterPadding 12 becomes CInt(12 * 144 / 96) = 18.
        Return CInt(value * dpi / 96.0)
    End Function

    Private Sub RebuildLayout()
        _layouts.Clear()
        Dim outerPad As Integer = ScaleForDpi(OuterPadding)
        Dim bubblePadX As Integer = ScaleForDpi(BubblePaddingX)
        Dim bubblePadY As Integer = ScaleForDpi(BubblePaddingY)
        Dim minBubbleWidth As Integer = ScaleForDpi(MinimumBubbleWidth)
        ' The floor keeps bubbles at least minimum width when the panel is narrower than its
        ' padding allows.
        Dim contentWidth As Integer = Math.Max(minBubbleWidth, ClientSize.Width - 2 * outerPad)
        ' Example at 96 DPI and 500 client width: content is 476, CInt(476 * 0.78) = 371, and
        ' subtracting 2 * 11 leaves 349 as the body wrap width.
        Dim maxBubbleWidth As Integer = Math.Max(ScaleForDpi(MinimumBubbleWidth), CInt(contentWidth * MaximumBubbleWidthPercent)) - 2 * bubblePadX
        Dim y As Integer = outerPad
        ' Starts at Date.MinValue, so the first message gets a date heading unless its timestamp
        ' falls on that day.
        Dim currentDay As Date = Date.MinValue

        For Each msg In _messages
            Dim layout As New BubbleLayout With {.Message = msg, .IsOutgoing = (msg.Folder = MessageFolder.Sent)}

            ' Only the date part is compared. Consecutive messages on one day share a single
            ' heading, assuming the list is chronological.
            If msg.Timestamp.Date <> currentDay Then
                currentDay = msg.Timestamp.Date
                layout.DateText = GetDateText(currentDay)
                layout.DateBounds = New Rectangle(outerPad, y, contentWidth, ScaleForDpi(DateLineHeight))
                y += ScaleForDpi(DateLineHeight)
            End If

            ' Strip any ANSRVR group prefix from the body before laying out the bubble.
            Dim detectedGroup As String = String.Empty
            ' detectedGroup comes back empty unless the body parsed as a group chat.
            Dim displayBody As String = GetDisplayBody(msg, layout.IsOutgoing, detectedGroup)
            layout.DisplayBody = displayBody

            ' Integer.MaxValue height means only the width constrains measuring, and the returned
            ' height covers every wrapped line.
            Dim bodySize = TextRenderer.MeasureText(
                displayBody, _bodyFont, New Size(maxBubbleWidth, Integer.MaxValue), BodyFlags)
            ' A single unbreakable word can measure wider than the limit. The clamp keeps the
            ' bubble within maxBubbleWidth.
            bodySize.Width = Math.Min(bodySize.Width, maxBubbleWidth)

            Dim statusText As String = String.Empty
            Dim isTimedOut As Boolean = False
            ' Status is resolved only for outgoing messages. Incoming layouts keep IsProblem False
            ' and never get a Re-send link.
            If layout.IsOutgoing Then GetStatus(msg, statusText, layout.IsProblem, isTimedOut)

            layout.MetaText = GetMetaText(msg, statusText)
            ' Append operator note for outgoing bubbles when a note exists.
            Dim noteText As String = Nothing
            ' Notes are looked up by message Id only for outgoing bubbles. An empty note adds
            ' nothing, not even a separator.
            If layout.IsOutgoing AndAlso _outgoingNotes IsNot Nothing AndAlso
               _outgoingNotes.TryGetValue(msg.Id, noteText) AndAlso noteText <> String.Empty Then
                layout.MetaText &= ActionSeparatorText & noteText
            End If

            ' --- sender line (incoming bubbles only) ---
            Dim senderLineHeight As Integer = 0
            Dim senderSize As Size = Size.Empty
            ' When sender names are shown, the callsign takes precedence over a detected group
            ' name on incoming bubbles.
            If _isShowingSenderNames AndAlso Not layout.IsOutgoing Then
                ' Incoming Group Chat: show underlying sender callsign.
                layout.SenderText = msg.FromCall
                layout.SenderColor = GetSenderColor(msg.FromCall)
                senderSize = TextRenderer.MeasureText(
                    layout.SenderText, _senderFont, Size.Empty,
                    TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
            ElseIf detectedGroup <> String.Empty Then
                ' Otherwise show the detected group name so the bubble is labelled.
                layout.SenderText = detectedGroup
                layout.SenderColor = GetSenderColor(detectedGroup)
                senderSize = TextRenderer.MeasureText(
                    layout.SenderText, _senderFont, Size.Empty,
                    TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
            End If
            ' A zero height means there is no sender line, so no extra gap is added to the bubble.
            If senderSize.Height > 0 Then senderLineHeight = senderSize.Height + ScaleForDpi(TextToMetaGap)

            Dim metaSize = TextRenderer.MeasureText(layout.MetaText, _metaFont, Size.Empty, LineFlags)
            Dim resendSize As Size = Size.Empty
            If isTimedOut Then
                ' The leading space is measured here and drawn in DrawBubble, which keeps the
                ' link's bounds matching its painted text.
                resendSize = TextRenderer.MeasureText(" " & ResendLinkText, _linkFont, Size.Empty, LineFlags)
            End If

            ' The meta line is the meta text plus an optional Re-send link on the same row.
            Dim metaLineWidth As Integer = metaSize.Width + resendSize.Width

            ' Reply Direct / Block Station action links for incoming bubbles that
            ' are not from the server; Block Station only when the sender can be
            ' blocklisted.
            Dim rdSize As Size = Size.Empty
            Dim sepSize As Size = Size.Empty
            Dim bsSize As Size = Size.Empty
            ' This needs sender actions enabled, an incoming message, and a sender that is not a
            ' server callsign. Otherwise all three sizes stay empty and no action row is added.
            If ShowSenderActions AndAlso Not layout.IsOutgoing AndAlso
                    Not AnsrvrProtocol.IsServerCallsign(msg.FromCall) Then
                rdSize = TextRenderer.MeasureText(ReplyDirectText, _actionFont, Size.Empty, LineFlags)
                ' The separator is measured only together with Block Station, so a lone Reply
                ' Direct has no dangling separator.
                If BlocklistActions.CanBlocklistAny({msg.FromCall}) Then
                    sepSize = TextRenderer.MeasureText(ActionSeparatorText, _metaFont, Size.Empty, LineFlags)
                    bsSize = TextRenderer.MeasureText(BlocklistText, _actionFont, Size.Empty, LineFlags)
                End If
            End If
            Dim actionLineWidth As Integer = rdSize.Width + sepSize.Width + bsSize.Width
            ' Reply Direct's height drives the row. Its presence alone decides whether the bubble
            ' grows by an action row.
            Dim actionRowHeight As Integer = If(rdSize.Height > 0, rdSize.Height + ScaleForDpi(TextToMetaGap), 0)

            ' The width is the widest of body, meta line, sender and actions, plus padding on both
            ' sides. Example: body 200, meta 150, no sender or actions, padding 11 gives 222.
            Dim bubbleWidth As Integer = Math.Max(Math.Max(bodySize.Width, metaLineWidth),
                                                  Math.Max(senderSize.Width, actionLineWidth)) + 2 * bubblePadX
            ' Stacks top padding, sender line with its gap, body, the gap, meta line, the optional
            ' action row and bottom padding.
            Dim bubbleHeight As Integer = bubblePadY + senderLineHeight + bodySize.Height +
                                          ScaleForDpi(TextToMetaGap) + metaSize.Height +
                                          actionRowHeight + bubblePadY
            ' Outgoing bubbles are right-aligned to the content edge; incoming bubbles start at
            ' the left padding.
            Dim bubbleX As Integer = If(layout.IsOutgoing, outerPad + contentWidth - bubbleWidth, outerPad)

            layout.Bubble = New Rectangle(bubbleX, y, bubbleWidth, bubbleHeight)
            If senderSize.Height > 0 Then
                layout.SenderBounds = New Rectangle(
                    bubbleX + bubblePadX, y + bubblePadY, senderSize.Width, senderSize.Height)
            End If
            ' The width is the wrap limit rather than the measured width, so drawing wraps at the
            ' same points that measuring did.
            layout.TextBounds = New Rectangle(bubbleX + bubblePadX, y + bubblePadY + senderLineHeight, maxBubbleWidth, bodySize.Height)

            ' The meta line is right-aligned inside outgoing bubbles and left-aligned inside
            ' incoming ones.
            Dim metaLineX As Integer = If(layout.IsOutgoing,
                                           bubbleX + bubbleWidth - bubblePadX - metaLineWidth,
                                           bubbleX + bubblePadX)
            Dim metaLineY As Integer = y + bubblePadY + senderLineHeight + bodySize.Height + ScaleForDpi(TextToMetaGap)
            layout.MetaBounds = New Rectangle(metaLineX, metaLineY, metaSize.Width, metaSize.Height)
            If isTimedOut Then
                ' Placed directly after the meta text with the meta height, so the two share one
                ' baseline row.
                layout.ResendBounds = New Rectangle(metaLineX + metaSize.Width, metaLineY, resendSize.Width, metaSize.Height)
            End If

            ' Layout action links on a row below the meta line.
            If rdSize.Height > 0 Then
                Dim actionRowY As Integer = metaLineY + metaSize.Height + ScaleForDpi(TextToMetaGap)
                ' The action row is always left-aligned, which suits the incoming bubbles it is
                ' built for.
                layout.ReplyDirectBounds = New Rectangle(bubbleX + bubblePadX, actionRowY, rdSize.Width, rdSize.Height)
                If bsSize.Width > 0 Then
                    layout.ActionSeparatorBounds = New Rectangle(layout.ReplyDirectBounds.Right, actionRowY, sepSize.Width, rdSize.Height)
                    layout.BlocklistBounds = New Rectangle(layout.ActionSeparatorBounds.Right, actionRowY, bsSize.Width, rdSize.Height)
                End If
            End If

            _layouts.Add(layout)
            ' The next bubble or date heading starts one gap below this bubble.
            y += bubbleHeight + ScaleForDpi(BubbleGap)
        Next

        ' Removes the trailing gap added after the last bubble and adds bottom padding. Example: y
        ' = 500 after the loop at 96 DPI gives 500 + 12 - 8 = 504.
        _contentHeight = y + outerPad - ScaleForDpi(BubbleGap)
        ' A zero minimum with no messages removes the scrollbar, so the empty text centres in the
        ' visible area.
        AutoScrollMinSize = New Size(0, If(_messages.Count = 0, 0, _contentHeight))
    End Sub

    Private Shared Function GetDisplayBody(msg As AprsMessage, isOutgoing As Boolean, ByRef groupName As String) As String
        groupName = String.Empty
        ' A single space stands in for an empty body, so measuring still yields one line of
        ' height.
        Dim rawBody As String = If(String.IsNullOrEmpty(msg.Body), " ", msg.Body)
        Try
            ' No group processing needed for outgoing bubbles or non-group messages.
            If isOutgoing OrElse msg.GroupName = String.Empty OrElse Not AnsrvrService.IsEnabled OrElse
               AnsrvrProtocol.IsServerCallsign(msg.FromCall) Then Return rawBody
            ' Parses the original Body, not rawBody, so an empty body is parsed as it stands.
            Dim parsed As AnsrvrParseResult = AnsrvrProtocol.Parse(msg.Body, False)
            If parsed.Kind <> AnsrvrMessageKind.GroupChat Then Return rawBody
            groupName = parsed.GroupName
            ' A group message with empty text still shows a one-space body, keeping the bubble's
            ' height consistent.
            Return If(String.IsNullOrEmpty(parsed.Text), " ", parsed.Text)
        Catch ex As Exception
            ' On a parse failure the raw body is shown without a group label, rather than dropping
            ' the message.
            Log("!!MessageThreadView.GetDisplayBody: " & ex.Message)
            groupName = String.Empty
            Return rawBody
        End Try
    End Function

    Private Shared Function GetDateText(day As Date) As String
        ' Compared against the local clock's date at layout time, so headings change only when the
        ' layout is rebuilt.
        If day = Date.Today Then Return "Today"
        If day = Date.Today.AddDays(-1) Then Return "Yesterday"
        ' "D" is the current culture's long date pattern.
        Return day.ToString("D")
    End Function

    ''' <summary>
    ''' Resolves the human-readable status chip for an Outgoing message.
    ''' </summary>
    Private Shared Sub GetStatus(msg As AprsMessage, ByRef statusText As String, ByRef isProblem As Boolean, ByRef isTimedOut As Boolean)
        isProblem = False
        isTimedOut = False

        ' A message without a message number gets no status text at all.
        If msg.MsgNumber = String.Empty Then
            statusText = String.Empty
            Return
        End If
        ' The checks run in priority order. An acknowledgement wins even if rejected or timed-out
        ' flags are also set.
        If msg.IsAcknowledged Then
            statusText = "✓ Delivered"
            Return
        End If
        ' Rejected by the peer: bubble flagged as problem.
        ' No Re-send - the recipient already actively declined this message.
        If msg.IsRejected Then
            statusText = "✕ Rejected"
            isProblem = True
            Return
        End If
        ' Only this branch sets isTimedOut, which is the one case where RebuildLayout adds a
        ' Re-send link.
        If msg.IsTimedOut Then
            statusText = "Not delivered ·"
            isProblem = True
            isTimedOut = True
            Return
        End If
        ' This is the fallback for a numbered message that has none of the final states yet.
        statusText = "Waiting for ACK…"
    End Sub

    Private Shared Function GetMetaText(msg As AprsMessage, statusText As String) As String
        ' "t" is the current culture's short time. Example result: "14:05  ·  <via text>  ·  ✓
        ' Delivered".
        Dim parts As String = msg.Timestamp.ToString("t") & ActionSeparatorText & MessagingForm.GetViaText(msg)
        If statusText <> String.Empty Then parts &= ActionSeparatorText & statusText
        Return parts
    End Function

    ' ========== rendering ==========

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Try
            Dim g As Graphics = e.Graphics
            ' Antialiasing smooths the rounded bubble outlines drawn through Graphics paths.
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' With no messages, only the empty text is drawn, centred and wrapped within the
            ' client rectangle.
            If _messages.Count = 0 Then
                TextRenderer.DrawText(g, _emptyText, _emptyFont, ClientRectangle,
                                      ClrEmptyText,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter _
                                      Or TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)
                Return
            End If

            ' AutoScrollPosition.Y is zero or negative, so adding it moves content up as the user
            ' scrolls down.
            Dim offsetY As Integer = AutoScrollPosition.Y
            For Each layout As BubbleLayout In _layouts
                Dim visibleBubble = Offset(layout.Bubble, offsetY)
                Dim visibleDate = Offset(layout.DateBounds, offsetY)
                ' Skips a layout when both its bubble and its date heading end above the area
                ' being repainted.
                If visibleBubble.Bottom < e.ClipRectangle.Top AndAlso visibleDate.Bottom < e.ClipRectangle.Top Then Continue For
                If visibleDate.Top > e.ClipRectangle.Bottom AndAlso visibleBubble.Top > e.ClipRectangle.Bottom Then Exit For

                If layout.DateText <> String.Empty Then
                    TextRenderer.DrawText(g, layout.DateText, _dateFont, visibleDate, ClrDateText,
                                          TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine _
                                          Or TextFormatFlags.NoPadding Or TextFormatFlags.HorizontalCenter _
                                          Or TextFormatFlags.VerticalCenter)
                End If

                ' The unscrolled layout is passed with the offset, because DrawBubble offsets each
                ' inner rectangle itself.
                DrawBubble(g, layout, visibleBubble, offsetY)
            Next

        Catch ex As Exception
            Log("!!MessageThreadView.OnPaint: " & ex.Message)
        End Try
    End Sub

    Private Sub DrawBubble(g As Graphics, layout As BubbleLayout, bubble As Rectangle, offsetY As Integer)
        Dim fill As Color = If(layout.IsOutgoing, ClrOutgoingBubble, ClrIncomingBubble)
        Dim textColor = If(layout.IsOutgoing, ClrOutgoingText, ClrIncomingText)

        ' The corner radius scales with DPI. The Using blocks release the path, brush and pen
        ' after each bubble.
        Using path = CreateRoundedRectangle(bubble, ScaleForDpi(BubbleCornerRadius))
            Using fillBrush As New SolidBrush(fill)
                g.FillPath(fillBrush, path)
            End Using
            ' Only incoming bubbles get a border, since their white fill would otherwise blend
            ' into the light background.
            If Not layout.IsOutgoing Then
                Using borderPen As New Pen(ClrIncomingBorder)
                    g.DrawPath(borderPen, path)
                End Using
            End If
        End Using

        ' Group-chat sender name displayed above body text.
        If layout.SenderText <> String.Empty Then
            TextRenderer.DrawText(g, layout.SenderText, _senderFont, Offset(layout.SenderBounds, offsetY),
                                  layout.SenderColor,
                                  TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
        End If

        ' Repeats the one-space fallback, so drawing never receives an empty or Nothing body.
        Dim displayBody As String = If(String.IsNullOrEmpty(layout.DisplayBody), " ", layout.DisplayBody)
        TextRenderer.DrawText(g, displayBody, _bodyFont, Offset(layout.TextBounds, offsetY),
                              textColor, BodyFlags)

        ' Outgoing meta text switches to the problem colour for rejected or timed-out messages.
        ' Incoming meta always uses the grey meta colour.
        Dim metaColor = If(layout.IsOutgoing,
                           If(layout.IsProblem, ClrProblemMeta, ClrOutgoingMeta),
                           ClrIncomingMeta)
        TextRenderer.DrawText(g, layout.MetaText, _metaFont, Offset(layout.MetaBounds, offsetY),
                              metaColor, LineFlags)

        ' An empty ResendBounds means the message did not time out, so there is no link to draw.
        If Not layout.ResendBounds.IsEmpty Then
            TextRenderer.DrawText(g, " " & ResendLinkText, _linkFont, Offset(layout.ResendBounds, offsetY),
                                  ClrProblemMeta, LineFlags)
        End If

        If Not layout.ReplyDirectBounds.IsEmpty Then
            TextRenderer.DrawText(g, ReplyDirectText, _actionFont, Offset(layout.ReplyDirectBounds, offsetY),
                                  ClrReplyAction, LineFlags)
        End If
        ' The separator is drawn only alongside Block Station, matching how RebuildLayout sized
        ' them.
        If Not layout.BlocklistBounds.IsEmpty Then
            TextRenderer.DrawText(g, ActionSeparatorText, _metaFont, Offset(layout.ActionSeparatorBounds, offsetY),
                                  ClrIncomingMeta, LineFlags)
            TextRenderer.DrawText(g, BlocklistText, _actionFont, Offset(layout.BlocklistBounds, offsetY),
                                  ClrBlocklistAction, LineFlags)
        End If
    End Sub

    Private Shared Function Offset(bounds As Rectangle, offsetY As Integer) As Rectangle
        ' Only Y shifts, because AutoScrollMinSize has zero width and content never scrolls
        ' horizontally.
        Return New Rectangle(bounds.X, bounds.Y + offsetY, bounds.Width, bounds.Height)
    End Function

    Private Shared Function CreateRoundedRectangle(bounds As Rectangle, radius As Integer) As GraphicsPath
        ' The diameter is clamped to the smaller side. Example: radius 12 at 96 DPI gives 24, but
        ' a bubble 20 tall uses 20.
        Dim diameter = Math.Min(radius * 2, Math.Min(bounds.Width, bounds.Height))
        Dim path As New GraphicsPath()
        ' A diameter of 1 or less cannot form arcs, so the shape falls back to a plain rectangle.
        If diameter <= 1 Then
            path.AddRectangle(bounds)
            Return path
        End If
        path.AddArc(bounds.X, bounds.Y, diameter, diameter, 180, 90)
        ' Right and Bottom are exclusive edges. Subtracting 1 keeps the right and bottom arcs
        ' inside the pixels the bubble covers.
        path.AddArc(bounds.Right - diameter - 1, bounds.Y, diameter, diameter, 270, 90)
        path.AddArc(bounds.Right - diameter - 1, bounds.Bottom - diameter - 1, diameter, diameter, 0, 90)
        path.AddArc(bounds.X, bounds.Bottom - diameter - 1, diameter, diameter, 90, 90)
        ' Closing the figure adds the straight edges between the four corner arcs.
        path.CloseFigure()
        Return path
    End Function

    ' ========== interaction ==========

    Protected Overrides Sub OnResize(e As EventArgs)
        ' Captured before the base resize, while ClientSize still has its old value.
        Dim wasAtBottom As Boolean = IsScrolledToEnd()
        MyBase.OnResize(e)
        Try
            ' A new width changes wrapping and bubble sizes, so every layout is rebuilt.
            RebuildLayout()
            If wasAtBottom Then ScrollToEnd()
            Invalidate()
        Catch ex As Exception
            Log("!!MessageThreadView.OnResize: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnScroll(se As ScrollEventArgs)
        MyBase.OnScroll(se)
        ' Painting adds the scroll offset by hand, so the whole view must repaint after each
        ' scroll.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' The wheel scrolls through AutoScroll, so the manual painting must be refreshed here too.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The cursor becomes a hand over any of the three links. Each hit test scans every layout
        ' on every move.
        Dim overLink As Boolean = (FindResendLink(e.Location) IsNot Nothing) OrElse
                                  (FindReplyDirectLink(e.Location) IsNot Nothing) OrElse
                                  (FindBlocklistLink(e.Location) IsNot Nothing)
        Cursor = If(overLink, Cursors.Hand, Cursors.Default)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        ' A right click reports only incoming bubbles. Outgoing bubbles and empty space do
        ' nothing.
        If e.Button = MouseButtons.Right Then
            Dim bubble = FindIncomingBubble(e.Location)
            If bubble IsNot Nothing Then
                RaiseEvent IncomingRightClicked(Me, bubble.Message, e.Location)
            End If
            Return
        End If
        ' Middle and other buttons are ignored.
        If e.Button <> MouseButtons.Left Then Return
        ' At most one event is raised per click, checked in the order Re-send, Reply Direct, Block
        ' Station.
        Dim hitResend = FindResendLink(e.Location)
        If hitResend IsNot Nothing Then
            RaiseEvent ResendRequested(Me, hitResend.Message)
            Return
        End If
        Dim hitRd = FindReplyDirectLink(e.Location)
        If hitRd IsNot Nothing Then
            RaiseEvent ReplyDirectRequested(Me, hitRd.Message)
            Return
        End If
        Dim hitBl = FindBlocklistLink(e.Location)
        If hitBl IsNot Nothing Then
            RaiseEvent BlocklistRequested(Me, hitBl.Message)
        End If
    End Sub

    Private Function FindBlocklistLink(location As Point) As BubbleLayout
        ' The offset is read at call time, so hit tests match what is currently painted.
        Dim offsetY = AutoScrollPosition.Y
        For Each layout As BubbleLayout In _layouts
            If Not layout.BlocklistBounds.IsEmpty AndAlso
                    Offset(layout.BlocklistBounds, offsetY).Contains(location) Then
                Return layout
            End If
        Next
        Return Nothing
    End Function

    Private Function FindReplyDirectLink(location As Point) As BubbleLayout
        Dim offsetY = AutoScrollPosition.Y
        For Each layout As BubbleLayout In _layouts
            If Not layout.ReplyDirectBounds.IsEmpty AndAlso
                    Offset(layout.ReplyDirectBounds, offsetY).Contains(location) Then
                Return layout
            End If
        Next
        Return Nothing
    End Function

    Private Function FindIncomingBubble(location As Point) As BubbleLayout
        Dim offsetY = AutoScrollPosition.Y
        For Each layout As BubbleLayout In _layouts
            ' Matches anywhere in the bubble rectangle, not only the text. The first match in list
            ' order wins.
            If Not layout.IsOutgoing AndAlso Offset(layout.Bubble, offsetY).Contains(location) Then
                Return layout
            End If
        Next
        Return Nothing
    End Function

    Private Function FindResendLink(location As Point) As BubbleLayout
        Dim offsetY = AutoScrollPosition.Y
        For Each layout As BubbleLayout In _layouts
            ' Non-timed-out layouts have empty ResendBounds, so they are skipped before the
            ' containment test.
            If Not layout.ResendBounds.IsEmpty AndAlso Offset(layout.ResendBounds, offsetY).Contains(location) Then
                Return layout
            End If
        Next
        Return Nothing
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' The fonts are released only on explicit disposal, since they are managed objects
            ' owned by this control.
            If disposing Then
                _bodyFont.Dispose()
                _metaFont.Dispose()
                _linkFont.Dispose()
                _actionFont.Dispose()
                _dateFont.Dispose()
                _emptyFont.Dispose()
                _senderFont.Dispose()
            End If
        Finally
            ' Finally guarantees the base control is disposed even if releasing a font throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
