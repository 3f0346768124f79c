Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' Marker that draws an optional circle and a symbol icon at its position, scaled to
''' mapIconSizeInPixels and centred by Offset. The nested tooltip class draws the callsign label.
''' The marker owns its icon image, its two circle brushes and its tooltip font, and releases them
''' in Dispose.
''' </summary>
Public Class MapIcon
    Inherits GMapMarker

    Public Shared _apppath As String = System.AppDomain.CurrentDomain.BaseDirectory
    Private _image As Image
    Private _point As PointLatLng
    ''' <summary>
    ''' Derived from the icon size. With mapIconSizeInPixels = 24 it gives 12 + 4 = 16, so the
    ''' circle is 32 px across and a little larger than the icon.
    ''' </summary>
    Public Property CircleRadius As Integer = (My.Settings.mapIconSizeInPixels / 2) + 4
    Private ReadOnly _circleBrush As SolidBrush
    Private ReadOnly _emergencyCircleBrush As SolidBrush
    ''' <summary>
    ''' Alpha out of 255 for the red emergency fill, against 102 for the yellow highlight.
    ''' </summary>
    Private Const EmergencyCircleAlpha As Integer = 130
    Public Property ShowCircle As Boolean = False
    Public Property IsEmergency As Boolean = False

    ''' <summary>
    ''' Both default to "/". The property setters only store the value and do not rebuild the icon.
    ''' SetImage rebuilds the icon and also writes both fields.
    ''' </summary>
    Private _symbolTable As String = "/"
    Private _symbolCode As String = "/"
    Public Property SymbolTable As String
        Get
            Return _symbolTable
        End Get
        Set(value As String)
            _symbolTable = value
        End Set
    End Property
    Public Property SymbolCode As String
        Get
            Return _symbolCode
        End Get
        Set(value As String)
            _symbolCode = value
        End Set
    End Property

    Private _tooltipFont As Font
    ''' <summary>
    ''' Set on the first Dispose so that later calls do not dispose the image, brushes and font a
    ''' second time.
    ''' </summary>
    Private _tooltipDisposed As Boolean = False

    ' ── Tooltip style (rounded rectangle, modern flat) ──
    Public Property TooltipStyle As TooltipStyle = PinPoint.TooltipStyle.Rounded
    Public Property TooltipCornerRadius As Single = 0 ' 0 = native curvature (font-height-derived)
    Public Property TooltipPaddingH As Integer = 8
    Public Property TooltipPaddingV As Integer = 5
    Public Property TooltipOffsetX As Integer = 20
    Public Property TooltipOffsetY As Integer = -30

    ' ── Tooltip colors ──
    Public Property TooltipBackColor As Color = Color.White
    ''' <summary>
    ''' Opacities run 0 to 1 and are turned into alpha by ClampAlpha. For example, 0.745 × 255 =
    ''' 189.975, which becomes 190.
    ''' </summary>
    Public Property TooltipBackOpacity As Single = 0.745
    Public Property TooltipBorderColor As Color = Color.DarkGray
    Public Property TooltipBorderOpacity As Single = 1.0
    Public Property TooltipBorderWidth As Single = 1.0
    Public Property TooltipTextColor As Color = Color.FromArgb(&H40, &H40, &H40)

    ' ── Tooltip font (default Arial 10 pt) ──
    Public Property TooltipFont As Font
        Get
            Return _tooltipFont
        End Get
        Set(value As Font)
            ' Assigning Nothing is ignored and keeps the current font. Assigning a different font
            ' disposes the old one, so the marker takes ownership of the new font, and the caller
            ' must not dispose it or share it.
            If value IsNot Nothing Then
                If _tooltipFont IsNot Nothing AndAlso Not Object.ReferenceEquals(_tooltipFont, value) Then
                    _tooltipFont.Dispose()
                End If
                _tooltipFont = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' 0 means unlimited width. A positive value makes MeasureString and DrawString wrap the label
    ''' at that many pixels.
    ''' </summary>
    Public Property TooltipMaxWidth As Integer = 0

    ' ── Tooltip drop shadow ──
    Public Property TooltipShowShadow As Boolean = False
    ''' <summary>
    ''' Pixels right and down by which the shadow copy of the box is shifted.
    ''' </summary>
    Public Property TooltipShadowOffset As Size = New Size(3, 3)
    Public Property TooltipShadowOpacity As Single = 0.35

    ' ── Tooltip leader line ──
    Public Property TooltipLeaderLine As Boolean = True
    Public Property TooltipLeaderLineWidth As Single = 1.0
    ''' <summary>
    ''' Shifts the icon end of the leader line away from the marker's local position.
    ''' </summary>
    Public Property TooltipLeaderLineAnchorOffset As Point = New Point(0, 0)

    Public Sub New(ByVal position As PointLatLng, ByVal table As String, ByVal symbol As String,
                   ByVal callsign As String, ByVal heading As Double, Optional ByVal highlight As Boolean = False)
        MyBase.New(position)

        _point = position

        ' Created before SetImage and before the tooltip, so the tooltip always finds a font to
        ' measure with.
        _tooltipFont = New Font("Arial", 10.0F, FontStyle.Regular)

        SetImage(table, symbol, heading)
        ShowCircle = highlight
        _circleBrush = New SolidBrush(Color.FromArgb(102, Color.Yellow))
        _emergencyCircleBrush = New SolidBrush(Color.FromArgb(EmergencyCircleAlpha, Color.Red))

        ' set tooltip text
        ToolTipText = callsign

        ' Setup tooltip
        Select Case My.Settings.mapToolTipMode
            ' Setting 0 shows the label only on hover. Every other value, including 2, shows it
            ' always.
            Case 0
                ToolTipMode = MarkerTooltipMode.OnMouseOver
            Case 2
                ToolTipMode = MarkerTooltipMode.Always
            Case Else
                ToolTipMode = MarkerTooltipMode.Always
        End Select

        Tag = callsign

        ' Attached last, after ToolTipText and the style defaults are in place.
        ToolTip = New MapIconToolTip(Me)


    End Sub

    Public Overrides Sub OnRender(ByVal g As Graphics)


        MyBase.OnRender(g)

        Dim x As Single
        Dim y As Single

        ' Any exception while drawing ends this marker's render here and is not passed on to the
        ' overlay.
        Try
            x = LocalPosition.X
            y = LocalPosition.Y

            ' The emergency circle takes priority over the highlight, so only one circle is ever
            ' drawn. Its top-left corner sits 5 px left of and 4 px above LocalPosition.
            If IsEmergency Then
                g.FillEllipse(_emergencyCircleBrush, x - 5, y - 4, CircleRadius * 2, CircleRadius * 2)
            ElseIf ShowCircle Then
                g.FillEllipse(_circleBrush, x - 5, y - 4, CircleRadius * 2, CircleRadius * 2)
            End If

            ' LocalPosition already includes Offset, so the image's top-left lands half an icon up
            ' and left of the geographic point.
            g.DrawImage(_image, x, y, My.Settings.mapIconSizeInPixels, My.Settings.mapIconSizeInPixels)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the icon for a new symbol or heading and re-centres the marker. It can be called
    ''' repeatedly, for example whenever the heading changes.
    ''' </summary>
    Public Sub SetImage(ByVal table As String, ByVal symbol As String, ByVal heading As Double)
        _symbolTable = table
        _symbolCode = symbol

        Dim previousImage = _image

        ' CInt rounds the heading to the nearest integer, with halves going to the even number:
        ' 89.5 becomes 90 and 90.5 becomes 90.
        _image = getIcon(table, symbol, CInt(heading))

        ' The old image is disposed only after the new one is assigned, so _image never points at
        ' a disposed bitmap.
        If previousImage IsNot Nothing Then
            previousImage.Dispose()
        End If

        ' Setup the button size to be the same as the size of the picture
        Size = New Size(My.Settings.mapIconSizeInPixels, My.Settings.mapIconSizeInPixels)

        ' Reset the Offset that is used by the GMapOverlay to draw the image
        ' correctly since the Offset property is also used to set the base point
        ' of the mbutton like the LocalPoint property. 
        Offset = New Point(-(My.Settings.mapIconSizeInPixels \ 2), -(My.Settings.mapIconSizeInPixels \ 2))

    End Sub

    ''' <summary>
    ''' The guard flag makes repeated calls release the owned resources only once. The base Dispose
    ''' still runs on every call.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Not _tooltipDisposed Then
            _tooltipDisposed = True
            If _image IsNot Nothing Then
                _image.Dispose()
                _image = Nothing
            End If
            _circleBrush?.Dispose()
            _emergencyCircleBrush?.Dispose()
            _tooltipFont?.Dispose()
        End If
        MyBase.Dispose()
    End Sub
    ' Setup a custom tooltip to draw background and modify text positioning    
    Private Class MapIconToolTip
        Inherits GMapToolTip

        Private ReadOnly _owner As MapIcon
        ''' <summary>
        ''' The box end of the leader is pushed 4 px past the corner arc's centre toward the corner,
        ''' so it ends under the box fill.
        ''' </summary>
        Private Const LEADER_BOX_OVERSHOOT As Integer = 4
        ''' <summary>
        ''' The icon end of the leader is moved 5 px from the marker point toward the box.
        ''' </summary>
        Private Const LEADER_ICON_INSET As Integer = 5

        Public Sub New(ByVal owner As MapIcon)
            MyBase.new(DirectCast(owner, GMapMarker))
            _owner = owner
        End Sub

        ''' <summary>
        ''' Draws the leader line first, then the shadow, background and border, and the text last.
        ''' Each later layer covers the one before it, so the box hides the end of the leader. Empty
        ''' text draws nothing and exits before any GDI+ objects are created.
        ''' </summary>
        Public Overrides Sub OnRender(ByVal g As Graphics)
            Dim text = _owner.ToolTipText
            If String.IsNullOrEmpty(text) Then Exit Sub

            Dim o = _owner

            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            Dim sf = New StringFormat(StringFormatFlags.NoClip) With {
                .Alignment = StringAlignment.Near,
                .LineAlignment = StringAlignment.Near
            }

            ' Measure text
            Dim maxBounds As SizeF = If(o.TooltipMaxWidth > 0,
                New SizeF(o.TooltipMaxWidth, Single.MaxValue),
                New SizeF(Single.MaxValue, Single.MaxValue))
            ' Measures the label inside the same bounds used later for drawing, so any wrapping
            ' matches what is drawn.
            Dim bounds = g.MeasureString(text, o.TooltipFont, maxBounds, sf)
            Dim textW = CInt(Math.Ceiling(bounds.Width))
            Dim textH = CInt(Math.Ceiling(bounds.Height))

            Dim charRanges = New CharacterRange() {New CharacterRange(0, text.Length)}
            sf.SetMeasurableCharacterRanges(charRanges)
            ' The region of the whole string gives the top of the actual glyphs, which can sit
            ' below the line box's top. Its Y is later subtracted from textY so the visible text,
            ' not the line box, is centred.
            Dim regs = g.MeasureCharacterRanges(text, o.TooltipFont, New RectangleF(0, 0, maxBounds.Width, maxBounds.Height), sf)
            Dim fontActualTop = regs(0).GetBounds(g).Y
            regs(0).Dispose()
            ' Clears the measurable ranges so the same StringFormat can be reused for DrawString.
            sf.SetMeasurableCharacterRanges(New CharacterRange() {})

            ' Compute box size
            Dim hPad = o.TooltipPaddingH
            Dim vPad = o.TooltipPaddingV
            ' With a 60×16 text and the default 8/5 padding, the box is 76×26.
            Dim boxW = textW + hPad * 2
            Dim boxH = textH + vPad * 2

            ' Position: ToolTipPosition is marker + Offset (centered at anchor).
            ' We want the bottom of the box at the top of the marker, then nudged up by TooltipOffsetY (negative moves up).
            ' BUT firstly attempt to offset to the right by TooltipOffsetX.
            ' But if the tooltip extends off the right edge of the screen, then offset to the left instead of the right
            ' But if the tooltip extends off the top edge of the screen, then offset (down/center) it
            Dim pos = marker.ToolTipPosition
            ' The box's bottom edge starts level with the tooltip anchor and is then shifted by
            ' the X and Y offsets. For an anchor at (100, 200) and a 76×26 box, the rectangle
            ' becomes (120, 144).
            Dim rect = New Rectangle(pos.X, pos.Y - boxH, boxW, boxH)
            rect.Offset(o.TooltipOffsetX, o.TooltipOffsetY)

            Dim view = g.VisibleClipBounds
            Dim flipH As Boolean = False
            Dim flipV As Boolean = False
            If rect.Right > view.Right Then
                ' Mirrors the box to the left of the marker. In the example this gives X = 100 −
                ' 20 − 76 = 4.
                rect.X = pos.X - o.TooltipOffsetX - boxW
                flipH = True
            End If
            If rect.Top < view.Top Then
                ' Places the box below the marker at the same distance it would have had above,
                ' for example Y = 200 + 30 = 230.
                rect.Y = pos.Y + Math.Abs(o.TooltipOffsetY)
                flipV = True
            End If

            ' Compute effective corner radius (only used for Rounded; Badge ignores it)
            Dim radius = ComputeRadius(o, boxH)

            ' leader line
            If o.TooltipLeaderLine Then
                DrawLeaderLine(g, o, rect, radius, flipH, flipV)
            End If

            ' background shape tooltip
            Using path = BuildBoxPath(o.TooltipStyle, rect, radius)
                ' Drop shadow (drawn BEFORE the background so bg fill covers it cleanly)
                If o.TooltipShowShadow Then
                    DrawShadow(g, path, o.TooltipShadowOffset, o.TooltipShadowOpacity)
                End If

                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

                'background
                Dim bgAlpha = ClampAlpha(o.TooltipBackOpacity)
                ' Only the RGB channels of the configured colour are used; the alpha always comes
                ' from the opacity setting.
                Using bg As New SolidBrush(Color.FromArgb(bgAlpha, o.TooltipBackColor.R, o.TooltipBackColor.G, o.TooltipBackColor.B))
                    g.FillPath(bg, path)
                End Using

                'border
                If o.TooltipBorderWidth > 0 Then
                    Dim brdAlpha = ClampAlpha(o.TooltipBorderOpacity)
                    Using bd As New Pen(Color.FromArgb(brdAlpha, o.TooltipBorderColor.R, o.TooltipBorderColor.G, o.TooltipBorderColor.B), o.TooltipBorderWidth)
                        bd.LineJoin = Drawing2D.LineJoin.Round
                        g.DrawPath(bd, path)
                    End Using
                End If

            End Using

            ' Draw text centered in the box
            Dim textX = rect.X + (rect.Width - textW) \ 2
            Dim textY = rect.Y + (rect.Height - textH) \ 2 - fontActualTop
            Dim textRect = New RectangleF(textX, textY, textW, textH)

            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            Using tb As New SolidBrush(o.TooltipTextColor)
                g.DrawString(text, o.TooltipFont, tb, textRect, sf)
            End Using
            sf.Dispose()
        End Sub

        ' ── Leader line (drawn from near the icon to the nearest rounded corner of the tooltip box) ──
        Private Shared Sub DrawLeaderLine(g As Graphics, o As MapIcon, rect As Rectangle, radius As Single,
                                      flipH As Boolean, flipV As Boolean)
            ' The radius is at least 1 px. For Badge, ComputeRadius returns 0, so the leader aims
            ' at a 1 px inset corner and not at the pill's curve.
            Dim rPx = CInt(Math.Round(CDbl(Math.Max(1.0F, radius))))

            ' Box-side start point sits slightly inside the corner arc so the leader
            ' slips under the border rather than butting against it.
            ' Icon-side end point is the marker position (plus TooltipLeaderLineAnchorOffset),
            ' inset towards the box corner.
            Dim startBox As Point
            Dim iconC As Point
            ' Each flip combination picks the box corner nearest the marker. Unflipped, that is
            ' the bottom-left corner. For a box with left 120, bottom 170 and rPx 8, the start is
            ' (124, 166), while the icon end is 5 px right of and 5 px above the anchor.
            If Not flipH AndAlso Not flipV Then
                startBox = New Point(rect.Left + rPx - LEADER_BOX_OVERSHOOT, rect.Bottom - rPx + LEADER_BOX_OVERSHOOT)
                iconC = New Point(o.LocalPosition.X + o.TooltipLeaderLineAnchorOffset.X + LEADER_ICON_INSET,
                                  o.LocalPosition.Y + o.TooltipLeaderLineAnchorOffset.Y - LEADER_ICON_INSET)
            ElseIf flipH AndAlso Not flipV Then
                startBox = New Point(rect.Right - rPx + LEADER_BOX_OVERSHOOT, rect.Bottom - rPx + LEADER_BOX_OVERSHOOT)
                iconC = New Point(o.LocalPosition.X + o.TooltipLeaderLineAnchorOffset.X - LEADER_ICON_INSET,
                                  o.LocalPosition.Y + o.TooltipLeaderLineAnchorOffset.Y - LEADER_ICON_INSET)
            ElseIf Not flipH AndAlso flipV Then
                startBox = New Point(rect.Left + rPx - LEADER_BOX_OVERSHOOT, rect.Top + rPx - LEADER_BOX_OVERSHOOT)
                iconC = New Point(o.LocalPosition.X + o.TooltipLeaderLineAnchorOffset.X + LEADER_ICON_INSET,
                                  o.LocalPosition.Y + o.TooltipLeaderLineAnchorOffset.Y + LEADER_ICON_INSET)
            Else
                startBox = New Point(rect.Right - rPx + LEADER_BOX_OVERSHOOT, rect.Top + rPx - LEADER_BOX_OVERSHOOT)
                iconC = New Point(o.LocalPosition.X + o.TooltipLeaderLineAnchorOffset.X - LEADER_ICON_INSET,
                                  o.LocalPosition.Y + o.TooltipLeaderLineAnchorOffset.Y + LEADER_ICON_INSET)
            End If

            Dim borderAlpha = ClampAlpha(o.TooltipBorderOpacity)
            ' The leader uses the border colour and border opacity so that it reads as part of the
            ' box outline.
            Using lp As New Pen(Color.FromArgb(borderAlpha, o.TooltipBorderColor.R, o.TooltipBorderColor.G, o.TooltipBorderColor.B),
                                   o.TooltipLeaderLineWidth)
                lp.StartCap = Drawing2D.LineCap.NoAnchor
                lp.EndCap = Drawing2D.LineCap.NoAnchor
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                g.DrawLine(lp, iconC, startBox)
            End Using
        End Sub

        ' ── Shape path builder (Square / Rounded / Badge) ──
        Private Shared Function BuildBoxPath(style As TooltipStyle, rect As Rectangle,
                                             radius As Single) As Drawing2D.GraphicsPath
            ' Badge uses half the box height as its radius, which gives a pill shape.
            ' ComputeRadius returns 0 for Badge, so its radius is decided here.
            Select Case style
                Case PinPoint.TooltipStyle.Square : Return BuildSquarePath(rect)
                Case PinPoint.TooltipStyle.Badge : Return BuildRoundedRectPath(rect, rect.Height / 2.0F)
                Case Else : Return BuildRoundedRectPath(rect, radius)
            End Select
        End Function

        Private Shared Function BuildSquarePath(rect As Rectangle) As Drawing2D.GraphicsPath
            Dim p As New Drawing2D.GraphicsPath()
            p.AddRectangle(rect)
            p.CloseFigure()
            Return p
        End Function

        Private Shared Function BuildRoundedRectPath(rect As Rectangle, radius As Single) As Drawing2D.GraphicsPath
            ' The radius is clamped to between 1 and half the shorter side. For example, a request
            ' of 20 on a 76×26 box becomes 13.
            Dim maxR = Math.Min(rect.Width, rect.Height) / 2.0F
            If radius > maxR Then radius = maxR
            If radius < 1 Then radius = 1.0F

            Dim d = radius * 2
            Dim p As New Drawing2D.GraphicsPath()
            ' The four corner arcs are added clockwise starting at the top-left. The figure closes
            ' the straight edges between them.
            p.AddArc(CSng(rect.X), CSng(rect.Y), d, d, 180.0F, 90.0F)
            p.AddArc(rect.Right - d, CSng(rect.Y), d, d, 270.0F, 90.0F)
            p.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0.0F, 90.0F)
            p.AddArc(CSng(rect.X), rect.Bottom - d, d, d, 90.0F, 90.0F)
            p.CloseFigure()
            Return p
        End Function

        ' ── Drop shadow (translate path slightly, fill with translucent black) ──
        Private Shared Sub DrawShadow(g As Graphics, boxPath As Drawing2D.GraphicsPath, offset As Size, opacity As Single)
            Dim shadowAlpha = ClampAlpha(opacity)
            ' A fully transparent shadow is skipped entirely.
            If shadowAlpha = 0 Then Exit Sub

            ' Save and Restore undo the translation even if the fill throws, so the box drawn
            ' afterwards is not shifted.
            Dim state = g.Save()
            Try
                g.TranslateTransform(offset.Width, offset.Height)
                Using sb As New SolidBrush(Color.FromArgb(shadowAlpha, 0, 0, 0))
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    g.FillPath(sb, boxPath)
                End Using
            Finally
                g.Restore(state)
            End Try
        End Sub

        ' ── Effective corner radius (0 means "use font-height default" or "ignored by style") ──
        Private Shared Function ComputeRadius(o As MapIcon, boxHeight As Integer) As Single
            If o.TooltipStyle = PinPoint.TooltipStyle.Badge Then
                Return 0.0F
            ElseIf o.TooltipCornerRadius > 0 Then
                Return o.TooltipCornerRadius
            Else
                ' When no radius is set, it is derived from the font height. If GetHeight returns
                ' 16, the result is ceil(7.2) = 8, capped at half the box height (13 for a 26 px
                ' box).
                Dim derived = CSng(Math.Ceiling(o.TooltipFont.GetHeight() * 0.45))
                Dim maxR = boxHeight / 2.0F
                Return If(derived < maxR, derived, maxR)
            End If
        End Function

        Private Shared Function ClampAlpha(opacity As Single) As Integer
            ' Opacity is scaled to 0–255 and clamped before rounding. For example, 1.5 gives 255
            ' and −0.2 gives 0.
            Return CInt(CDbl(Math.Min(255.0F, Math.Max(0.0F, opacity * 255.0F))))
        End Function
    End Class

End Class
