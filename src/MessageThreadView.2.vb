' Draws a chat-style message thread as custom-painted bubbles on a scrolling panel. SetMessages
' copies the caller's list. RebuildLayout then measures each message once and stores its date,
' bubble, text, meta and re-send rectangles in unscrolled content coordinates. OnPaint and
' FindResendLink shift those rectangles by AutoScrollPosition.Y rather than remeasuring them. The
' layout depends on client width and DPI, so a resize rebuilds it. SetMessages and OnResize read
' the scroll state before rebuilding, so a viewer at the bottom stays on the newest message, and a
' left click on a re-send link raises ResendRequested.
Imports System.Drawing.Drawing2D

''' <summary>
''' Inheriting Panel provides AutoScroll, and the scroll range comes only from the AutoScrollMinSize
''' height that RebuildLayout sets.
''' </summary>
Public Class MessageThreadView
    Inherits Panel

    ' ############################################################################################
    ' # Layout constants (unscaled, pixels at 96 DPI, scaled at runtime via ScaleForDpi)
    ' ############################################################################################
    Private Const OuterPadding As Integer = 12
    Private Const BubblePaddingX As Integer = 11
    Private Const BubblePaddingY As Integer = 7
    Private Const BubbleGap As Integer = 8
    Private Const BubbleCornerRadius As Integer = 12
    Private Const TextToMetaGap As Integer = 3
    Private Const DateLineHeight As Integer = 30
    Private Const MinimumBubbleWidth As Integer = 120
    ''' <summary>
    ''' This is the share of the usable row width that a bubble's text column may use. RebuildLayout
    ''' still enforces MinimumBubbleWidth before it subtracts the horizontal padding on both sides.
    ''' </summary>
    Private Const MaximumBubbleWidthPercent As Double = 0.78
    Private Const ResendLinkText As String = "Re-send"
    ''' <summary>
    ''' RebuildLayout measures with these flags and DrawBubble draws with them, so the wrapped
    ''' height computed in the layout matches the rendered text.
    ''' </summary>
    Private Const BodyFlags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl
    ''' <summary>
    ''' The meta text and the re-send link are both measured and drawn with these flags, so the link
    ''' rectangle sits directly after the meta text.
    ''' </summary>
    Private Const LineFlags As TextFormatFlags = TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix

    ' ############################################################################################
    ' # Theme colours
    ' ############################################################################################
    Private Shared ReadOnly ClrBackground As Color = Color.FromArgb(240, 242, 245)
    Private Shared ReadOnly ClrIncomingBubble As Color = Color.White
    Private Shared ReadOnly ClrIncomingBorder As Color = Color.FromArgb(218, 221, 226)
    Private Shared ReadOnly ClrIncomingText As Color = Color.FromArgb(30, 30, 35)
    Private Shared ReadOnly ClrIncomingMeta As Color = Color.FromArgb(120, 124, 132)
    Private Shared ReadOnly ClrOutgoingBubble As Color = Color.FromArgb(0, 122, 204)
    Private Shared ReadOnly ClrOutgoingText As Color = Color.White
    Private Shared ReadOnly ClrOutgoingMeta As Color = Color.FromArgb(205, 228, 248)
    ''' <summary>
    ''' This colour is used for the meta line of rejected or timed-out outgoing messages and for the
    ''' re-send link.
    ''' </summary>
    Private Shared ReadOnly ClrProblemMeta As Color = Color.FromArgb(255, 214, 120)
    Private Shared ReadOnly ClrDateText As Color = Color.FromArgb(120, 124, 132)
    Private Shared ReadOnly ClrEmptyText As Color = Color.FromArgb(140, 144, 152)

    ' ############################################################################################
    ' # Internal data model
    ' ############################################################################################
    Private NotInheritable Class BubbleLayout
        Public Property Message As AprsMessage
        Public Property IsOutgoing As Boolean
        Public Property DateText As String = String.Empty
        ''' <summary>
        ''' This stays an empty rectangle when the message falls on the same day as the previous
        ''' one, because only the first message of a day gets a date header.
        ''' </summary>
        Public Property DateBounds As Rectangle
        ''' <summary>
        ''' This and the other bounds are content coordinates measured from the top of the thread.
        ''' Callers add AutoScrollPosition.Y before drawing or hit testing.
        ''' </summary>
        Public Property Bubble As Rectangle
        ''' <summary>
        ''' The width is the full maximum text width rather than the measured width, so drawing
        ''' wraps at the same width that was measured.
        ''' </summary>
        Public Property TextBounds As Rectangle
        Public Property MetaText As String
        Public Property MetaBounds As Rectangle
        Public Property IsProblem As Boolean
        ''' <summary>
        ''' This is set only for timed-out outgoing messages. Both DrawBubble and FindResendLink
        ''' treat an empty rectangle as "no link".
        ''' </summary>
        Public Property ResendBounds As Rectangle
    End Class

    ''' <summary>
    ''' OnMouseClick raises this on a left click inside a bubble's re-send link and passes that
    ''' bubble's message.
    ''' </summary>
    Public Event ResendRequested(sender As Object, message As AprsMessage)

    ' ############################################################################################
    ' # Private fields
    ' ############################################################################################
    Private ReadOnly _messages As New List(Of AprsMessage)
    ''' <summary>
    ''' There is one entry per message in _messages, in the same order, and RebuildLayout rebuilds
    ''' the whole list each time.
    ''' </summary>
    Private ReadOnly _layouts As New List(Of BubbleLayout)
    ''' <summary>
    ''' RebuildLayout computes this total scrollable height. IsScrolledToEnd and ScrollToEnd both
    ''' read it, so it must be current before either is used.
    ''' </summary>
    Private _contentHeight As Integer
    Private _emptyText As String = String.Empty

    Private ReadOnly _bodyFont As Font
    Private ReadOnly _metaFont As Font
    Private ReadOnly _linkFont As Font
    Private ReadOnly _dateFont As Font
    Private ReadOnly _emptyFont As Font

    ' ############################################################################################
    ' # Construction
    ' ############################################################################################
    Public Sub New()
        ' Double buffering with all painting in WM_PAINT prevents flicker. ResizeRedraw repaints
        ' the whole control whenever its size changes.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)
        BackColor = ClrBackground
        AutoScroll = True

        ' The control creates and owns these fonts and releases them in Dispose.
        _bodyFont = New Font("Segoe UI", 10.0F, FontStyle.Regular)
        _metaFont = New Font("Segoe UI", 8.0F, FontStyle.Regular)
        _linkFont = New Font("Segoe UI", 8.0F, FontStyle.Bold Or FontStyle.Underline)
        _dateFont = New Font("Segoe UI", 8.0F, FontStyle.Bold)
        _emptyFont = New Font("Segoe UI", 9.5F, FontStyle.Regular)
    End Sub

    ' ############################################################################################
    ' # Public API
    ' ############################################################################################

    ''' <summary>Text shown centred in the control when the thread has no messages.</summary>
    Public Property EmptyText As String
        Get
            Return _emptyText
        End Get
        Set(value As String)
            ' A null value becomes an empty string so OnPaint can always draw it. The invalidate
            ' matters only while the thread is empty, because the text is shown only then.
            _emptyText = If(value, String.Empty)
            Invalidate()
        End Set
    End Property

    ''' <summary>Replaces the displayed messages and re-scrolls to the end when relevant.</summary>
    Public Sub SetMessages(messages As IList(Of AprsMessage))
        Try
            ' The scroll state and the old last message are captured before the list is replaced.
            ' IsScrolledToEnd reads _contentHeight, which RebuildLayout overwrites.
            Dim wasEmpty As Boolean = _messages.Count = 0
            Dim scrolledToEnd As Boolean = IsScrolledToEnd()
            Dim previousLast As AprsMessage = If(_messages.Count > 0, _messages(_messages.Count - 1), Nothing)

            _messages.Clear()
            ' AddRange copies the items, so later changes to the caller's list show only after the
            ' next SetMessages call. A Nothing argument simply empties the thread.
            If messages IsNot Nothing Then _messages.AddRange(messages)

            Dim newLast As AprsMessage = If(_messages.Count > 0, _messages(_messages.Count - 1), Nothing)
            ' The comparison is by reference, so any different last object counts as new. Only a
            ' sent message forces the scroll, which keeps the user's own reply visible even while
            ' older messages are being read.
            Dim sentReplyAdded As Boolean = newLast IsNot Nothing AndAlso
                                           newLast IsNot previousLast AndAlso
                                           newLast.Folder = MessageFolder.Sent

            RebuildLayout()

            ' The view jumps to the end when it was empty, when the viewer was already at the
            ' bottom, or when a new sent message arrived. Otherwise the current position is kept.
            If wasEmpty OrElse scrolledToEnd OrElse sentReplyAdded Then ScrollToEnd()
            Invalidate()
        Catch ex As Exception
            functions.Log("!!MessageThreadView.SetMessages: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Scrolls to the newest message.</summary>
    Public Sub ScrollToEnd()
        ' AutoScrollPosition is assigned a positive offset but reads back negative. Math.Max keeps
        ' it at the top when the content fits, e.g. content 1000 and client 400 give an offset of
        ' 600.
        AutoScrollPosition = New Point(0, Math.Max(0, _contentHeight - ClientSize.Height))
    End Sub

    ' ############################################################################################
    ' # Private helpers
    ' ############################################################################################

    ' ============================================================================================
    ' Summary:
    '  Returns true when the viewport is at (or within one bubble gap of) the bottom.
    Private Function IsScrolledToEnd() As Boolean
        ' Negating AutoScrollPosition.Y gives the scroll offset. For example, at 96 DPI with
        ' content 1000 and client 400, the view counts as at the end once the offset reaches 592,
        ' which allows one BubbleGap of slack.
        Return -AutoScrollPosition.Y + ClientSize.Height >= _contentHeight - ScaleForDpi(BubbleGap)
    End Function

    ' ============================================================================================
    ' Summary:
    '  Scales a constant defined at 96 DPI to the current monitor's DPI.
    Private Function ScaleForDpi(value As Integer) As Integer
        ' A DeviceDpi of zero falls back to 96, which leaves the values unscaled.
        Dim dpi As Integer = If(DeviceDpi > 0, DeviceDpi, 96)
        ' For example, at 144 DPI OuterPadding 12 becomes 18, and at 120 DPI BubblePaddingY 7
        ' gives 8.75, which CInt rounds to 9.
        Return CInt(value * dpi / 96.0)
    End Function

    ' ============================================================================================
    ' Summary:
    '  Resolves the status text and delivery state for a message displayed in this thread.
    Private Shared Sub GetStatus(msg As AprsMessage,
                                 ByRef statusText As String,
                                 ByRef isProblem As Boolean,
                                 ByRef isTimedOut As Boolean)
        ' Both flags are reset first so they are defined on every early return.
        isProblem = False
        isTimedOut = False

        ' A message with no message number shows no delivery status at all.
        If msg.MsgNumber = String.Empty Then
            statusText = String.Empty
            Return
        End If

        ' The checks run in priority order: acknowledged beats rejected, rejected beats timed out,
        ' and everything else is pending.
        If msg.IsAcknowledged Then
            statusText = "✓ Delivered"
            Return
        End If

        If msg.IsRejected Then
            statusText = "✕ Rejected"
            isProblem = True
            Return
        End If

        ' Only this case sets isTimedOut, which RebuildLayout uses to decide whether to show the
        ' re-send link. The trailing dot separates the status from that link.
        If msg.IsTimedOut Then
            statusText = "Not delivered ·"
            isProblem = True
            isTimedOut = True
            Return
        End If

        statusText = "Waiting for ACK…"
    End Sub

    ' ============================================================================================
    ' Summary:
    '  Builds the meta line that appears below each bubble (time, via and delivery status).
    Private Shared Function GetMetaText(msg As AprsMessage, statusText As String) As String
        ' The meta line joins the short time ("t" format, current culture), the text from
        ' MessagingForm.GetViaText and, when present, the status, using spaced middle dots.
        Dim text As String = msg.Timestamp.ToString("t") & "  ·  " & MessagingForm.GetViaText(msg)
        If statusText <> String.Empty Then text &= "  ·  " & statusText
        Return text
    End Function

    ' ############################################################################################
    ' # Painting
    ' ############################################################################################
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Try
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' The empty-thread text is centred over the client rectangle without any scroll
            ' offset, since RebuildLayout gives an empty thread no scroll range.
            If _messages.Count = 0 Then
                TextRenderer.DrawText(g, _emptyText, _emptyFont, ClientRectangle, ClrEmptyText,
                                      TextFormatFlags.WordBreak Or TextFormatFlags.HorizontalCenter Or
                                      TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
                Return
            End If

            ' This value is zero or negative, and adding it converts content coordinates into
            ' client coordinates.
            Dim offsetY As Integer = AutoScrollPosition.Y

            For Each layout As BubbleLayout In _layouts
                Dim bubbleBounds As Rectangle = Offset(layout.Bubble, offsetY)
                Dim dateBounds As Rectangle = Offset(layout.DateBounds, offsetY)
                ' A layout is skipped only when both its date line and its bubble end above the
                ' clip area, because the header sits above its bubble.
                If bubbleBounds.Bottom < e.ClipRectangle.Top AndAlso dateBounds.Bottom < e.ClipRectangle.Top Then Continue For
                ' The loop stops at the first layout whose date line and bubble both start below
                ' the clip area, since layouts are stored in increasing y order.
                If dateBounds.Top > e.ClipRectangle.Bottom AndAlso bubbleBounds.Top > e.ClipRectangle.Bottom Then Exit For

                If layout.DateText <> String.Empty Then
                    TextRenderer.DrawText(g, layout.DateText, _dateFont, dateBounds, ClrDateText,
                                          TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or
                                          TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter)
                End If

                DrawBubble(g, layout, bubbleBounds, offsetY)
            Next
        Catch ex As Exception
            functions.Log("!!MessageThreadView.OnPaint: " & ex.Message)
        End Try
    End Sub

    ' ============================================================================================
    ' Summary:
    '  Draws one chat bubble, its body, meta line and optional re-send link.
    Private Sub DrawBubble(g As Graphics, layout As BubbleLayout, bubble As Rectangle, offsetY As Integer)
        ' Outgoing (Sent folder) bubbles are filled blue and right-aligned, while incoming ones
        ' are white with a grey outline.
        Dim bubbleColor As Color = If(layout.IsOutgoing, ClrOutgoingBubble, ClrIncomingBubble)

        ' The same path is used for the fill and the border, so the outline follows the fill
        ' exactly, and the path is disposed afterwards.
        Using path As GraphicsPath = CreateRoundedRectangle(bubble, ScaleForDpi(BubbleCornerRadius))
            Using bubbleBrush As New SolidBrush(bubbleColor)
                g.FillPath(bubbleBrush, path)
            End Using
            If Not layout.IsOutgoing Then
                Using border As New Pen(ClrIncomingBorder)
                    g.DrawPath(border, path)
                End Using
            End If
        End Using

        Dim bodyColor As Color = If(layout.IsOutgoing, ClrOutgoingText, ClrIncomingText)
        ' An empty body is replaced with " ", just as in RebuildLayout, so the drawn text fills
        ' the single line that was measured.
        Dim body As String = If(String.IsNullOrEmpty(layout.Message.Body), " ", layout.Message.Body)
        TextRenderer.DrawText(g, body, _bodyFont, Offset(layout.TextBounds, offsetY), bodyColor, BodyFlags)

        ' The problem colour applies only to outgoing bubbles. Incoming messages never carry a
        ' status, because GetStatus runs only for outgoing ones.
        Dim metaColor As Color =
            If(layout.IsOutgoing,
               If(layout.IsProblem, ClrProblemMeta, ClrOutgoingMeta),
               ClrIncomingMeta)
        TextRenderer.DrawText(g, layout.MetaText, _metaFont, Offset(layout.MetaBounds, offsetY), metaColor, LineFlags)

        If Not layout.ResendBounds.IsEmpty Then
            ' The leading space matches the string measured in RebuildLayout and leaves a gap
            ' after the meta text's trailing dot.
            TextRenderer.DrawText(g, " " & ResendLinkText, _linkFont, Offset(layout.ResendBounds, offsetY), ClrProblemMeta, LineFlags)
        End If
    End Sub

    ''' <summary>
    ''' Only the vertical position shifts, because AutoScrollMinSize has zero width and so there is
    ''' no horizontal scroll.
    ''' </summary>
    Private Shared Function Offset(bounds As Rectangle, offsetY As Integer) As Rectangle
        Return New Rectangle(bounds.X, bounds.Y + offsetY, bounds.Width, bounds.Height)
    End Function

    Private Shared Function CreateRoundedRectangle(bounds As Rectangle, radius As Integer) As GraphicsPath
        ' The diameter is clamped to the smaller side so opposite arcs cannot overlap. For
        ' example, radius 12 at 96 DPI gives 24, but a bubble 20 pixels tall uses 20, which makes
        ' its ends semicircular.
        Dim diameter As Integer = Math.Min(radius * 2, Math.Min(bounds.Width, bounds.Height))
        Dim path As New GraphicsPath()

        ' A bounds rectangle that is too small for arcs gets a plain rectangle instead.
        If diameter <= 1 Then
            path.AddRectangle(bounds)
            Return path
        End If

        ' The arcs are added clockwise from the top-left corner. GraphicsPath joins consecutive
        ' arcs with straight edges, and CloseFigure adds the final left edge.
        path.AddArc(bounds.X, bounds.Y, diameter, diameter, 180, 90)
        ' Subtracting one from Right and Bottom keeps each arc on the last pixel inside the
        ' bounds, so the border pen stays within the bubble.
        path.AddArc(bounds.Right - diameter - 1, bounds.Y, diameter, diameter, 270, 90)
        path.AddArc(bounds.Right - diameter - 1, bounds.Bottom - diameter - 1, diameter, diameter, 0, 90)
        path.AddArc(bounds.X, bounds.Bottom - diameter - 1, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Recomputes every rectangle from _messages, the client width and the DPI, walking the
    ''' messages top to bottom while accumulating y. It must run after any of these change and
    ''' before painting or hit testing.
    ''' </summary>
    Private Sub RebuildLayout()
        _layouts.Clear()

        Dim outerPaddingPx As Integer = ScaleForDpi(OuterPadding)
        Dim bubblePaddingXPx As Integer = ScaleForDpi(BubblePaddingX)
        Dim bubblePaddingYPx As Integer = ScaleForDpi(BubblePaddingY)

        ' For example, at 96 DPI with a client width of 500, the usable width is 476 and the text
        ' width is max(120, 371) - 22 = 349.
        Dim usableWidth As Integer = Math.Max(ScaleForDpi(MinimumBubbleWidth), ClientSize.Width - 2 * outerPaddingPx)
        Dim maxTextWidth As Integer = Math.Max(ScaleForDpi(MinimumBubbleWidth), CInt(usableWidth * MaximumBubbleWidthPercent)) - 2 * bubblePaddingXPx
        Dim y As Integer = outerPaddingPx
        ' Nothing for a Date is Date.MinValue, so the first message gets a date header unless its
        ' date equals that value.
        Dim previousMessageDay As Date = Nothing

        For Each msg As AprsMessage In _messages
            Dim layout As New BubbleLayout With {
                .Message = msg,
                .IsOutgoing = msg.Folder = MessageFolder.Sent
            }

            If msg.Timestamp.Date <> previousMessageDay Then
                previousMessageDay = msg.Timestamp.Date
                layout.DateText = GetDateText(previousMessageDay)
                layout.DateBounds = New Rectangle(outerPaddingPx, y, usableWidth, ScaleForDpi(DateLineHeight))
                y += ScaleForDpi(DateLineHeight)
            End If

            ' Measuring against a width cap with unbounded height gives the wrapped height. An
            ' empty body is measured as " " so it still gets one line of height.
            Dim bodyMeasureSize As Size = TextRenderer.MeasureText(If(String.IsNullOrEmpty(msg.Body), " ", msg.Body),
                                                                   _bodyFont,
                                                                   New Size(maxTextWidth, Integer.MaxValue),
                                                                   BodyFlags)
            ' The width is clamped in case the measured width exceeds the proposed width, so the
            ' bubble never grows past the text column.
            bodyMeasureSize.Width = Math.Min(bodyMeasureSize.Width, maxTextWidth)

            Dim statusText As String = String.Empty
            Dim canResend As Boolean = False
            ' Incoming messages keep an empty status and no link. GetStatus writes IsProblem
            ' through ByRef, and VB copies the property value back after the call.
            If layout.IsOutgoing Then GetStatus(msg, statusText, layout.IsProblem, canResend)
            layout.MetaText = GetMetaText(msg, statusText)

            ' A Size.Empty proposal measures the meta text on one unconstrained line.
            Dim metaSize As Size = TextRenderer.MeasureText(layout.MetaText, _metaFont, Size.Empty, LineFlags)
            Dim resendSize As Size = Size.Empty
            If canResend Then resendSize = TextRenderer.MeasureText(" " & ResendLinkText, _linkFont, Size.Empty, LineFlags)

            Dim metaLineWidth As Integer = metaSize.Width + resendSize.Width
            ' The bubble is as wide as the wider of the body and the meta line plus link, plus
            ' padding on both sides. This width is not capped by maxTextWidth.
            Dim bubbleWidth As Integer = Math.Max(bodyMeasureSize.Width, metaLineWidth) + 2 * bubblePaddingXPx
            Dim bubbleHeight As Integer = bubblePaddingYPx + bodyMeasureSize.Height + ScaleForDpi(TextToMetaGap) + metaSize.Height + bubblePaddingYPx
            ' Outgoing bubbles end at the right edge of the usable area, and incoming ones start
            ' at the left padding.
            Dim bubbleLeft As Integer = If(layout.IsOutgoing, outerPaddingPx + usableWidth - bubbleWidth, outerPaddingPx)

            layout.Bubble = New Rectangle(bubbleLeft, y, bubbleWidth, bubbleHeight)
            layout.TextBounds = New Rectangle(bubbleLeft + bubblePaddingXPx, y + bubblePaddingYPx, maxTextWidth, bodyMeasureSize.Height)

            ' The meta line is right-aligned inside outgoing bubbles and left-aligned inside
            ' incoming ones, and the link follows it on the right.
            Dim metaLeft As Integer = If(layout.IsOutgoing, bubbleLeft + bubbleWidth - bubblePaddingXPx - metaLineWidth, bubbleLeft + bubblePaddingXPx)
            Dim metaTop As Integer = y + bubblePaddingYPx + bodyMeasureSize.Height + ScaleForDpi(TextToMetaGap)
            layout.MetaBounds = New Rectangle(metaLeft, metaTop, metaSize.Width, metaSize.Height)
            If canResend Then layout.ResendBounds = New Rectangle(metaLeft + metaSize.Width, metaTop, resendSize.Width, metaSize.Height)

            _layouts.Add(layout)
            y += bubbleHeight + ScaleForDpi(BubbleGap)
        Next

        ' This removes the gap added after the last bubble and adds bottom padding. For example,
        ' one message with a header and a 50-pixel bubble at 96 DPI gives y = 12 + 30 + 50 + 8 =
        ' 100, so the content height is 100 + 12 - 8 = 104.
        _contentHeight = y + outerPaddingPx - ScaleForDpi(BubbleGap)
        ' An empty thread gets a zero minimum height, so there is no scroll range while the empty
        ' text is shown.
        AutoScrollMinSize = New Size(0, If(_messages.Count = 0, 0, _contentHeight))
    End Sub

    Private Shared Function GetDateText(day As Date) As String
        ' The day is compared with Date.Today at layout time, so "Today" and "Yesterday" only
        ' change when the layout is next rebuilt.
        If day = Date.Today Then
            Return "Today"
        ElseIf day = Date.Today.AddDays(-1) Then
            Return "Yesterday"
        Else
            ' Older days use the current culture's long date pattern ("D").
            Return day.ToString("D")
        End If
    End Function

    ' ############################################################################################
    ' # Resize, scroll and mouse handling
    ' ############################################################################################
    Protected Overrides Sub OnResize(e As EventArgs)
        ' This is checked before the rebuild changes _contentHeight, so a viewer at the bottom
        ' stays there after text rewraps to the new width.
        Dim atEnd As Boolean = IsScrolledToEnd()
        MyBase.OnResize(e)

        Try
            RebuildLayout()
            If atEnd Then ScrollToEnd()
            Invalidate()
        Catch ex As Exception
            functions.Log("!!MessageThreadView.OnResize: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnScroll(se As ScrollEventArgs)
        MyBase.OnScroll(se)
        ' Painting positions everything from AutoScrollPosition, so the whole control is repainted
        ' after each scroll.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Wheel scrolling moves AutoScrollPosition as well, so the view is repainted to match.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' The same hit test as clicks is used, so the hand cursor appears exactly where a click
        ' would request a re-send.
        Cursor = If(FindResendLink(e.Location) Is Nothing, Cursors.Default, Cursors.Hand)
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)

        ' Only the left button triggers a re-send.
        If e.Button <> MouseButtons.Left Then Return

        Dim layout As BubbleLayout = FindResendLink(e.Location)
        If layout IsNot Nothing Then RaiseEvent ResendRequested(Me, layout.Message)
    End Sub

    Private Function FindResendLink(location As Point) As BubbleLayout
        ' The same offset as OnPaint keeps the clickable areas aligned with the drawn links.
        Dim offsetY As Integer = AutoScrollPosition.Y

        For Each layout As BubbleLayout In _layouts
            If layout.ResendBounds.IsEmpty Then Continue For
            ' Returns the first layout whose link contains the point, or Nothing when the point is
            ' over no link.
            If Offset(layout.ResendBounds, offsetY).Contains(location) Then Return layout
        Next

        Return Nothing
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing Then
                ' The fonts created in the constructor are released only on explicit disposal, and
                ' the Finally block makes sure the base disposal always runs.
                _bodyFont.Dispose()
                _metaFont.Dispose()
                _linkFont.Dispose()
                _dateFont.Dispose()
                _emptyFont.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
