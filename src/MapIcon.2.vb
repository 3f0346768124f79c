' A map marker that draws a station symbol image at its position, optionally over a yellow
' highlight circle or a red emergency circle, and paints its own tooltip through a nested
' GMapToolTip subclass. The constructor creates the tooltip font and both brushes, loads the image
' through SetImage and picks the tooltip mode from settings. SetImage can be called again later to
' swap the symbol and heading. On every render the nested renderer reads its styling from the
' owner's Tooltip* properties and measures the text. It places a box up and to the right of the
' marker, flips it when it would leave the visible clip, then draws the leader line, shadow, fill,
' border and text in that order. Dispose releases the image, brushes and font only once, guarded
' by a flag.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports GMap.NET.WindowsForms

Public Class MapIcon
    Inherits GMapMarker

    ' Alpha of the circle drawn when the station is flagged as an emergency.
    ' Kept stronger than the default ShowCircle highlight.
    Private Const EmergencyCircleAlpha As Integer = 130

    ''' <summary>
    ''' Owned by the marker: SetImage replaces it and disposes the previous one, and Dispose
    ''' releases the last one.
    ''' </summary>
    Private _image As Image
    Private _point As GMap.NET.PointLatLng
    Public Shared _apppath As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Read from settings once, at construction: an icon size of 24 gives 24/2+4 = 16, so the
    ''' circle is 32 px across. CInt rounds half to even, so a size of 25 gives 16.5, which becomes
    ''' 16.
    ''' </summary>
    Public Property CircleRadius As Integer = CInt(My.Settings.mapIconSizeInPixels / 2 + 4)

    Public Property ShowCircle As Boolean = False
    ''' <summary>
    ''' Takes precedence over ShowCircle in OnRender, so an emergency marker shows only the red
    ''' circle.
    ''' </summary>
    Public Property IsEmergency As Boolean = False

    ''' <summary>
    ''' Both brushes are created once in the constructor and released in Dispose.
    ''' </summary>
    Private ReadOnly _circleBrush As SolidBrush
    Private ReadOnly _emergencyCircleBrush As SolidBrush

    Private _symbolTable As String = "/"
    Private _symbolCode As String = "/"

    ''' <summary>
    ''' The setter only stores the string and does not reload the image; SetImage is what changes
    ''' the drawn symbol.
    ''' </summary>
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

    ' --- Tooltip styling properties ---
    ' The tooltip is painted entirely by MapIconToolTip below; every visual aspect
    ' is exposed through a property here so it can be adjusted (per instance or
    ' by changing the defaults) without touching the renderer.
    Public Property TooltipStyle As TooltipStyle = TooltipStyle.Rounded
    ''' <summary>
    ''' Ignored for the Badge style, whose radius is always half the box height.
    ''' </summary>
    Public Property TooltipCornerRadius As Single = 0.0F  ' 0 = auto (45 % of font height, clamped to half the box height)
    Public Property TooltipPaddingH As Integer = 8
    Public Property TooltipPaddingV As Integer = 5
    Public Property TooltipOffsetX As Integer = 20
    ''' <summary>
    ''' The offset moves the box's bottom-left corner away from the tooltip anchor. When the box is
    ''' flipped below the anchor, only the absolute value of this offset is used.
    ''' </summary>
    Public Property TooltipOffsetY As Integer = -30
    Public Property TooltipBackColor As Color = Color.White
    ''' <summary>
    ''' Converted by ClampAlpha, so 0.745 gives 189.975, which rounds to alpha 190; the colour's own
    ''' alpha is replaced.
    ''' </summary>
    Public Property TooltipBackOpacity As Single = 0.745F       ' 0..1
    Public Property TooltipBorderColor As Color = Color.DarkGray
    Public Property TooltipBorderOpacity As Single = 1.0F       ' 0..1
    Public Property TooltipBorderWidth As Single = 1.0F
    Public Property TooltipTextColor As Color = Color.FromArgb(64, 64, 64)
    ''' <summary>
    ''' Assigning Nothing is ignored. Assigning a different font disposes the previous one, so a
    ''' font handed to a marker must not be in use elsewhere.
    ''' </summary>
    Public Property TooltipFont As Font
        Get
            Return _tooltipFont
        End Get
        Set(value As Font)
            If value Is Nothing Then Return
            If _tooltipFont IsNot Nothing AndAlso Not ReferenceEquals(_tooltipFont, value) Then
                _tooltipFont.Dispose()
            End If
            _tooltipFont = value
        End Set
    End Property
    ''' <summary>
    ''' When positive, this is the layout width given to MeasureString, so longer text wraps onto
    ''' more lines and the box grows in height.
    ''' </summary>
    Public Property TooltipMaxWidth As Integer = 0              ' 0/negative = no wrap
    Public Property TooltipShowShadow As Boolean = False
    Public Property TooltipShadowOffset As New Size(3, 3)
    Public Property TooltipShadowOpacity As Single = 0.35F      ' 0..1
    Public Property TooltipLeaderLine As Boolean = True         ' draws a small line from the box corner to the icon
    Public Property TooltipLeaderLineWidth As Single = 1.0F
    Public Property TooltipLeaderLineAnchorOffset As Point = New Point(0, 0)  ' extra offset of the leader line anchor (on top of the icon centre / renderer inset)

    Private _tooltipFont As Font
    ''' <summary>
    ''' Guards the whole Dispose body, not just the tooltip, so repeated calls release nothing
    ''' twice.
    ''' </summary>
    Private _tooltipDisposed As Boolean = False

    Public Sub New(position As GMap.NET.PointLatLng, table As String, symbol As String, callsign As String, heading As Double, Optional highlight As Boolean = False)
        MyBase.New(position)
        _point = position
        _tooltipFont = New Font("Arial", 10, FontStyle.Regular)
        SetImage(table, symbol, heading)
        ShowCircle = highlight
        _circleBrush = New SolidBrush(Color.FromArgb(102, Color.Yellow))
        _emergencyCircleBrush = New SolidBrush(Color.FromArgb(EmergencyCircleAlpha, Color.Red))
        ToolTipText = callsign
        ' A setting of 0 gives mouse-over tooltips; any other value shows them always.
        Select Case My.Settings.mapToolTipMode
            Case 0
                ToolTipMode = MarkerTooltipMode.OnMouseOver
            Case 2
                ToolTipMode = MarkerTooltipMode.Always
            Case Else
                ToolTipMode = MarkerTooltipMode.Always
        End Select
        Tag = callsign
        ' Assigned last, so the renderer is only attached once text, tag and mode are in place.
        ToolTip = New MapIconToolTip(Me)
    End Sub

    ''' <summary>
    ''' The base marker is drawn first, then the circle, then the image over it. Any exception from
    ''' these draws is caught here and ends this marker's drawing for the frame.
    ''' </summary>
    Public Overrides Sub OnRender(g As Graphics)
        MyBase.OnRender(g)
        Try
            Dim x As Single = LocalPosition.X
            Dim y As Single = LocalPosition.Y
            If IsEmergency Then
                ' The circle's top-left corner is 5 px left and 4 px above LocalPosition, with a
                ' diameter of twice CircleRadius.
                g.FillEllipse(_emergencyCircleBrush, x - 5, y - 4, CircleRadius * 2, CircleRadius * 2)
            ElseIf ShowCircle Then
                g.FillEllipse(_circleBrush, x - 5, y - 4, CircleRadius * 2, CircleRadius * 2)
            End If
            ' The image is scaled to the configured square size, whatever its own pixel size.
            g.DrawImage(_image, x, y, My.Settings.mapIconSizeInPixels, My.Settings.mapIconSizeInPixels)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The heading is passed as CInt, so it is rounded to a whole number.
    ''' </summary>
    Public Sub SetImage(table As String, symbol As String, heading As Double)
        _symbolTable = table
        _symbolCode = symbol

        ' The old image is kept until the new one is assigned, so _image is never left holding a
        ' disposed image.
        Dim myImage As Image = _image
        _image = functions.getIcon(table, symbol, CInt(heading))
        myImage?.Dispose()

        ' Set the size and offset to use custom image size.
        Size = New Size(My.Settings.mapIconSizeInPixels, My.Settings.mapIconSizeInPixels)
        ' Centres the marker on its coordinate with integer division: a size of 24 gives an offset
        ' of (-12, -12), and 25 also gives -12.
        Offset = New Point(-My.Settings.mapIconSizeInPixels \ 2, -My.Settings.mapIconSizeInPixels \ 2)

    End Sub

    ''' <summary>
    ''' The base Dispose runs on every call, even after this class's own resources were released.
    ''' </summary>
    Public Overrides Sub Dispose()
        If Not _tooltipDisposed Then
            _tooltipDisposed = True
            _image?.Dispose()
            _image = Nothing
            _circleBrush?.Dispose()
            _emergencyCircleBrush?.Dispose()
            _tooltipFont?.Dispose()
        End If
        MyBase.Dispose()
    End Sub

    ' ---------------------------------------------------------------------
    '  MapIconToolTip - custom rendering of the marker tooltip.
    '  Exposes every visual aspect (corner style, radius, padding, offset,
    '  colours, opacity, border, font, text colour, max width, shadow, leader
    '  line) as owner properties on MapIcon.
    ' ---------------------------------------------------------------------
    Private Class MapIconToolTip
        Inherits GMapToolTip

        ''' <summary>
        ''' Gives typed access to the MapIcon styling properties, which the base Marker reference
        ''' does not expose.
        ''' </summary>
        Private ReadOnly _owner As MapIcon

        Private Const LEADER_BOX_OVERSHOOT As Integer = 4 ' tiny gap between tooltip box and icon centre.
        Private Const LEADER_ICON_INSET As Integer = 5    ' inset from icon centre, away from the rim of the circle.

        Public Sub New(owner As MapIcon)
            MyBase.New(owner)
            _owner = owner
        End Sub

        Public Overrides Sub OnRender(g As Graphics)
            Dim tip = _owner.ToolTipText
            ' Empty or missing text draws nothing at all, not even the leader line.
            If String.IsNullOrEmpty(tip) Then Return
            Dim o = _owner

            g.TextRenderingHint = TextRenderingHint.AntiAlias

            Dim fmt = New StringFormat(StringFormatFlags.NoClip) With {
                .Alignment = StringAlignment.Near,
                .LineAlignment = StringAlignment.Near
            }
            Dim measureSize = If(o.TooltipMaxWidth > 0,
                             New SizeF(o.TooltipMaxWidth, Single.MaxValue),
                             New SizeF(Single.MaxValue, Single.MaxValue))
            ' Sizes are rounded up, so a measured width of 57.3 becomes 58.
            Dim textSize = g.MeasureString(tip, o.TooltipFont, measureSize, fmt)
            Dim textWidth = CInt(Math.Ceiling(textSize.Width))
            Dim textHeight = CInt(Math.Ceiling(textSize.Height))

            ' Measure where the first line's ink starts so the text is centred
            ' visually; GDI inherently positions the line so its ascender starts at
            ' 0 ignoring font.GetHeight(), and a fixed vertical padding overflows on the
            ' bottom side while looking tight on top.
            fmt.SetMeasurableCharacterRanges({New CharacterRange(0, tip.Length)})
            ' A single range over the whole string yields one region, whose bounds' Y is the gap
            ' above the first line's ink.
            Dim firstCharRegions = g.MeasureCharacterRanges(tip, o.TooltipFont,
                                                            New RectangleF(0, 0, measureSize.Width, measureSize.Height), fmt)
            Dim inkTopOffset = firstCharRegions(0).GetBounds(g).Y
            firstCharRegions(0).Dispose()
            ' Clears the ranges before the same format object is reused for DrawString.
            fmt.SetMeasurableCharacterRanges(New CharacterRange() {})

            Dim padH = o.TooltipPaddingH
            Dim padV = o.TooltipPaddingV
            ' With text 58×16 and padding 8 and 5, the box is 74×26.
            Dim boxW = textWidth + padH * 2
            Dim boxH = textHeight + padV * 2

            Dim anchor = Marker.ToolTipPosition
            ' The box starts with its bottom edge on the anchor. For an anchor at (100, 200) it is
            ' (100, 174), and the default offset of (20, -30) moves it to (120, 144).
            Dim rect = New Rectangle(anchor.X, anchor.Y - boxH, boxW, boxH)
            rect.Offset(o.TooltipOffsetX, o.TooltipOffsetY)
            Dim clip = g.VisibleClipBounds

            Dim flipH = False
            Dim flipV = False
            ' Mirrors the box to the left of the anchor: X = 100 − 20 − 74 = 6.
            If rect.Right > clip.Right Then
                rect.X = anchor.X - o.TooltipOffsetX - boxW
                flipH = True
            End If
            ' Moves the box below the anchor: top = 200 + 30 = 230. Each flip is decided
            ' independently.
            If rect.Top < clip.Top Then
                rect.Y = anchor.Y + Math.Abs(o.TooltipOffsetY)
                flipV = True
            End If

            ' Computed once and shared, so the leader line ends near the same corner the box path
            ' rounds.
            Dim radius = ComputeRadius(o, boxH)

            ' Drawn before the fill, so any part of the line that reaches inside the box is
            ' covered by it.
            If o.TooltipLeaderLine Then DrawLeaderLine(g, o, rect, radius, flipH, flipV)

            Using path = BuildBoxPath(o.TooltipStyle, rect, radius)
                ' Drawn before the fill, so the box paints over the shadow and only the offset
                ' edge shows.
                If o.TooltipShowShadow Then DrawShadow(g, path, o.TooltipShadowOffset, o.TooltipShadowOpacity)

                g.SmoothingMode = SmoothingMode.AntiAlias
                Dim bgA = ClampAlpha(o.TooltipBackOpacity)
                Using bgBrush = New SolidBrush(Color.FromArgb(bgA, CInt(o.TooltipBackColor.R), CInt(o.TooltipBackColor.G), CInt(o.TooltipBackColor.B)))
                    g.FillPath(bgBrush, path)
                End Using
                ' A width of zero or less skips the border entirely.
                If o.TooltipBorderWidth > 0.0F Then
                    Dim borderA = ClampAlpha(o.TooltipBorderOpacity)
                    Using pen = New Pen(Color.FromArgb(borderA, CInt(o.TooltipBorderColor.R), CInt(o.TooltipBorderColor.G), CInt(o.TooltipBorderColor.B)), o.TooltipBorderWidth)
                        pen.LineJoin = LineJoin.Round
                        g.DrawPath(pen, path)
                    End Using
                End If
            End Using

            Dim textDrawX = rect.X + (rect.Width - textWidth) \ 2
            ' The box is 26 tall and the text 16, so the margin is (26−16)\2 = 5. With an ink
            ' offset of 2 the text starts 3 px below the box top and looks vertically centred.
            Dim textDrawY = rect.Y + (rect.Height - textHeight) \ 2 - inkTopOffset
            Dim textBox = New RectangleF(textDrawX, textDrawY, textWidth, textHeight)
            ' Measuring used AntiAlias, but the text is drawn with ClearType grid fitting.
            g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            Using txtBrush = New SolidBrush(o.TooltipTextColor)
                g.DrawString(tip, o.TooltipFont, txtBrush, textBox, fmt)
            End Using

            fmt.Dispose()
        End Sub

        ''' <summary>
        ''' Picks the box corner nearest the icon from the two flip flags. For the unflipped box,
        ''' which sits up and to the right, the line runs from its bottom-left corner to a point 5
        ''' px right of and above the icon anchor. Each flip mirrors both ends.
        ''' </summary>
        Private Shared Sub DrawLeaderLine(g As Graphics, o As MapIcon, rect As Rectangle,
                                          radius As Single, flipH As Boolean, flipV As Boolean)
            ' Treated as at least 1 px, so a radius of 0 still gives a usable corner.
            Dim rInt = CInt(Math.Max(1.0F, radius))

            Dim boxEnd As Point
            Dim iconAnchor As Point
            If flipH = False AndAlso flipV = False Then
                boxEnd = New Point(rect.Left + rInt - LEADER_BOX_OVERSHOOT, rect.Bottom - rInt + LEADER_BOX_OVERSHOOT)
                iconAnchor = New Point(o.LocalPosition.X + o.TooltipLeaderLineAnchorOffset.X + LEADER_ICON_INSET, o.LocalPosition.Y + o.TooltipLeaderLineAnchorOffset.Y - LEADER_ICON_INSET)
            ElseIf flipH AndAlso flipV = False Then
                boxEnd = New Point(rect.Right - rInt + LEADER_BOX_OVERSHOOT, rect.Bottom - rInt + LEADER_BOX_OVERSHOOT)
                iconAnchor = New Point(o.LocalPosition.X + o.TooltipLeaderLineAnchorOffset.X - LEADER_ICON_INSET, o.LocalPosition.Y + o.TooltipLeaderLineAnchorOffset.Y - LEADER_ICON_INSET)
            ElseIf flipH = False AndAlso flipV Then
                boxEnd = New Point(rect.Left + rInt - LEADER_BOX_OVERSHOOT, rect.Top + rInt - LEADER_BOX_OVERSHOOT)
                iconAnchor = New Point(o.LocalPosition.X + o.TooltipLeaderLineAnchorOffset.X + LEADER_ICON_INSET, o.LocalPosition.Y + o.TooltipLeaderLineAnchorOffset.Y + LEADER_ICON_INSET)
            Else
                boxEnd = New Point(rect.Right - rInt + LEADER_BOX_OVERSHOOT, rect.Top + rInt - LEADER_BOX_OVERSHOOT)
                iconAnchor = New Point(o.LocalPosition.X + o.TooltipLeaderLineAnchorOffset.X - LEADER_ICON_INSET, o.LocalPosition.Y + o.TooltipLeaderLineAnchorOffset.Y + LEADER_ICON_INSET)
            End If

            ' The line uses the border colour and opacity, so it matches the box outline.
            Dim lineAlpha = ClampAlpha(o.TooltipBorderOpacity)
            Using leaderPen = New Pen(Color.FromArgb(lineAlpha, CInt(o.TooltipBorderColor.R), CInt(o.TooltipBorderColor.G), CInt(o.TooltipBorderColor.B)), o.TooltipLeaderLineWidth)
                leaderPen.StartCap = LineCap.NoAnchor
                leaderPen.EndCap = LineCap.NoAnchor
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.DrawLine(leaderPen, iconAnchor, boxEnd)
            End Using
        End Sub

        ''' <summary>
        ''' Square ignores the radius, Badge always uses half the box height, and Rounded or any
        ''' other value uses the given radius. The caller owns and disposes the returned path.
        ''' </summary>
        Private Shared Function BuildBoxPath(style As TooltipStyle, rect As Rectangle, radius As Single) As GraphicsPath
            Select Case style
                Case TooltipStyle.Square
                    Return BuildSquarePath(rect)
                Case TooltipStyle.Badge
                    Return BuildRoundedRectPath(rect, CSng(rect.Height) / 2.0F)
                Case Else
                    Return BuildRoundedRectPath(rect, radius)
            End Select
        End Function

        Private Shared Function BuildSquarePath(rect As Rectangle) As GraphicsPath
            Dim path = New GraphicsPath()
            path.AddRectangle(rect)
            path.CloseFigure()
            Return path
        End Function

        ''' <summary>
        ''' The radius is clamped to between 1 and half the shorter side. For a 74×26 box a radius
        ''' of 20 becomes 13, giving a 26 px diameter and a pill shape. The arcs run clockwise from
        ''' the top-left corner.
        ''' </summary>
        Private Shared Function BuildRoundedRectPath(rect As Rectangle, radius As Single) As GraphicsPath
            Dim maxR = Math.Min(rect.Width, rect.Height) / 2.0F
            If radius > maxR Then radius = maxR
            If radius < 1.0F Then radius = 1.0F
            Dim diameter = radius * 2.0F

            Dim path = New GraphicsPath()
            path.AddArc(CSng(rect.X), CSng(rect.Y), diameter, diameter, 180, 90)
            path.AddArc(rect.Right - diameter, CSng(rect.Y), diameter, diameter, 270, 90)
            path.AddArc(rect.Right - diameter, rect.Bottom - diameter, diameter, diameter, 0, 90)
            path.AddArc(CSng(rect.X), rect.Bottom - diameter, diameter, diameter, 90, 90)
            path.CloseFigure()
            Return path
        End Function

        ''' <summary>
        ''' Returns early when the clamped alpha is 0. The translation is undone in Finally, so
        ''' later drawing is not shifted even if filling fails.
        ''' </summary>
        Private Shared Sub DrawShadow(g As Graphics, boxPath As GraphicsPath, offset As Size, opacity As Single)
            Dim shadowAlpha = ClampAlpha(opacity)
            If shadowAlpha = 0 Then Return

            Dim saved = g.Save()
            Try
                g.TranslateTransform(offset.Width, offset.Height)
                Using sh = New SolidBrush(Color.FromArgb(shadowAlpha, 0, 0, 0))
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.FillPath(sh, boxPath)
                End Using
            Finally
                g.Restore(saved)
            End Try
        End Sub

        ''' <summary>
        ''' A font height of 16 gives ceiling(7.2) = 8. For a box 26 tall, half is 13, so 8 is used.
        ''' </summary>
        Private Shared Function ComputeRadius(o As MapIcon, boxHeight As Integer) As Single
            ' Badge corners are half the box height, matching the pill shape built in BuildBoxPath.
            If o.TooltipStyle = TooltipStyle.Badge Then Return boxHeight / 2.0F
            If o.TooltipCornerRadius > 0.0F Then Return o.TooltipCornerRadius
            Dim autoRadius = CSng(Math.Ceiling(o.TooltipFont.GetHeight() * 0.45))
            Dim halfHeight = boxHeight / 2.0F
            Return If(autoRadius < halfHeight, autoRadius, halfHeight)
        End Function

        ''' <summary>
        ''' 0.35 gives 89.25, rounded to 89. Values above 1 clamp to 255 and negative values to 0.
        ''' </summary>
        Private Shared Function ClampAlpha(opacity As Single) As Integer
            Return CInt(Math.Round(Math.Min(255.0F, Math.Max(0.0F, opacity * 255.0F))))
        End Function
    End Class

End Class
