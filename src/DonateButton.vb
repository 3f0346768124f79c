Imports System.ComponentModel
Imports System.Drawing.Drawing2D

''' <summary>
''' A custom-drawn donate button with a vector heart and orange pill shape.
''' </summary>
<DesignerCategory("Code")>
Public Class DonateButton
    Inherits Control

    Const DefaultButtonText As String = "Donate"
    Const HoverLightening As Double = 0.14
    Const PressedDarkening As Double = 0.12
    Const TopLightening As Double = 0.2
    Const BottomDarkening As Double = 0.04
    Const BorderDarkening As Double = 0.28
    Const GlossAlpha As Integer = 48
    Const FocusInset As Single = 3F
    Const TextHeightFraction As Single = 0.42F
    Const HeartHeightFraction As Single = 0.4F
    Const HeartTextGapFraction As Single = 0.22F
    Const LightBaseLuminance As Double = 0.55

    Shared ReadOnly DefaultBaseColor As Color = Color.FromArgb(247, 168, 31)
    Shared ReadOnly DarkTextColor As Color = Color.FromArgb(52, 34, 6)
    Shared ReadOnly HeartOnLightColor As Color = Color.FromArgb(200, 30, 52)

    ''' <summary>
    ''' The base colour is always held opaque, because the setter drops alpha. Hover and pressed
    ''' state change only the painted shades, never this field.
    ''' </summary>
    Dim _baseColor As Color = DefaultBaseColor
    Dim _isHot As Boolean
    Dim _isPressed As Boolean

    Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.StandardClick Or
                 ControlStyles.Selectable Or
                 ControlStyles.UserPaint Or
                 ControlStyles.SupportsTransparentBackColor, True)

        Cursor = Cursors.Hand
        Text = DefaultButtonText
        Size = New Size(150, 40)
        TabStop = True
        AccessibleRole = AccessibleRole.PushButton
        AccessibleName = DefaultButtonText
    End Sub

    <Category("Appearance"), Description("The main colour of the button; the gradient, border, hover shade and text colour follow from it.")>
    Public Property BaseColor As Color
        Get
            Return _baseColor
        End Get
        Set(value As Color)
            ' Alpha is discarded, so the pill is always painted opaque and a default-valued colour
            ' compares equal to DefaultBaseColor in ShouldSerializeBaseColor.
            _baseColor = Color.FromArgb(value.R, value.G, value.B)
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' The designer finds ShouldSerializeBaseColor and ResetBaseColor by naming convention.
    ''' Together they keep the default colour out of generated code and enable "Reset" in the
    ''' property grid.
    ''' </summary>
    Private Function ShouldSerializeBaseColor() As Boolean
        Return _baseColor <> DefaultBaseColor
    End Function

    Private Sub ResetBaseColor()
        BaseColor = DefaultBaseColor
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        _isHot = True
        Invalidate()
        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        _isHot = False
        ' Leaving while the button is held clears the pressed look, so dragging off the button
        ' does not leave it drawn sunken.
        _isPressed = False
        Invalidate()
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            _isPressed = True
            Focus()
            Invalidate()
        End If

        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        _isPressed = False
        Invalidate()
        MyBase.OnMouseUp(e)
    End Sub

    ''' <summary>
    ''' Space and Enter are claimed as input keys so they reach OnKeyDown rather than being consumed
    ''' by dialog key handling.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Space, Keys.Enter
                Return True
        End Select

        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then
            _isPressed = True
            Invalidate()
            e.Handled = True
        End If

        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        ' Click is raised on key-up only when the press also began on this control with one of
        ' these keys.
        If _isPressed Then
            If e.KeyCode = Keys.Space OrElse e.KeyCode = Keys.Enter Then
                _isPressed = False
                Invalidate()
                OnClick(EventArgs.Empty)
                e.Handled = True
            End If
        End If

        MyBase.OnKeyUp(e)
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        Invalidate()
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        ' Pressed state is cleared on focus loss so a key held while focus moves away cannot leave
        ' the button sunken or trigger a click on release.
        _isPressed = False
        Invalidate()
        MyBase.OnLostFocus(e)
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        Invalidate()
        MyBase.OnTextChanged(e)
    End Sub

    ''' <summary>
    ''' Blends each channel toward white for a positive amount or black for a negative one, with the
    ''' factor capped at 1. For example, with R=247 and amount 0.2, 247 + (255-247)*0.2 = 248.6,
    ''' which rounds to 249.
    ''' </summary>
    Private Shared Function Shade(color As Color, amount As Double) As Color
        Dim target = If(amount >= 0, 255, 0)
        Dim factor = Math.Min(1, Math.Abs(amount))

        Return Color.FromArgb(
            CInt(Math.Round(color.R + (target - color.R) * factor)),
            CInt(Math.Round(color.G + (target - color.G) * factor)),
            CInt(Math.Round(color.B + (target - color.B) * factor)))
    End Function

    Private Shared Function Luminance(color As Color) As Double
        ' Uses the Rec. 601 luma weights. The default orange (247,168,31) gives
        ' (73.853+98.616+3.534)/255 ≈ 0.69, which is at least 0.55, so it gets dark text and a red
        ' heart.
        Return (0.299 * color.R + 0.587 * color.G + 0.114 * color.B) / 255
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Try
            Dim g = e.Graphics
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            ' The half-pixel origin and the 2px reduction keep the 1px border on whole pixels and
            ' leave room for the 1px pressed offset. At 150x40 this gives 148x38, whose shifted
            ' bottom edge still ends inside the control.
            Dim bounds As New RectangleF(0.5F, 0.5F, Width - 2F, Height - 2F)
            ' Below 8px there is too little room for the pill and content, so nothing beyond the
            ' base paint is drawn.
            If bounds.Width < 8F OrElse bounds.Height < 8F Then
                Return
            End If
            If _isPressed Then
                bounds.Offset(0F, 1F)
            End If

            Dim fillTop As Color = Shade(_baseColor, TopLightening)
            Dim fillBottom As Color = Shade(_baseColor, -BottomDarkening)

            ' Pressed takes priority over hover, because the mouse is always over the button while
            ' it is held.
            If _isPressed Then
                fillTop = Shade(fillTop, -PressedDarkening)
                fillBottom = Shade(fillBottom, -PressedDarkening)
            ElseIf _isHot Then
                fillTop = Shade(fillTop, HoverLightening)
                fillBottom = Shade(fillBottom, HoverLightening)
            End If

            Dim borderColor As Color = Shade(_baseColor, -BorderDarkening)
            Dim lightBase As Boolean = Luminance(_baseColor) >= LightBaseLuminance
            Dim textColor As Color = If(lightBase, DarkTextColor, Color.White)
            Dim heartColor As Color = If(lightBase, HeartOnLightColor, Color.White)

            Using path As GraphicsPath = CreatePill(bounds)
                Using fillBrush As New LinearGradientBrush(bounds, fillTop, fillBottom, LinearGradientMode.Vertical)
                    g.FillPath(fillBrush, path)
                End Using

                ' The gloss covers the top 55% and fades from white at alpha 48 to fully
                ' transparent. It is clipped to the pill so its square corners do not show.
                Dim glossBounds As New RectangleF(bounds.X, bounds.Y, bounds.Width, bounds.Height * 0.55F)
                Dim previousClip As Region = g.Clip
                g.SetClip(path, CombineMode.Intersect)
                Using glossBrush As New LinearGradientBrush(
                    glossBounds,
                    Color.FromArgb(GlossAlpha, Color.White),
                    Color.FromArgb(0, Color.White),
                    LinearGradientMode.Vertical)
                    g.FillRectangle(glossBrush, glossBounds)
                End Using
                ' The earlier clip is restored before the border, text and focus cue are drawn, so
                ' they are not limited to the pill interior.
                g.Clip = previousClip
                previousClip.Dispose()

                Using borderPen As New Pen(borderColor, 1.0F)
                    g.DrawPath(borderPen, path)
                End Using
            End Using

            DrawContent(g, bounds, textColor, heartColor)

            ' The dotted focus pill, inset 3px, appears only when the system says focus cues
            ' should show, typically after keyboard navigation.
            If Focused AndAlso ShowFocusCues Then
                Using focusPath As GraphicsPath = CreatePill(RectangleF.Inflate(bounds, -FocusInset, -FocusInset))
                    Using focusPen As New Pen(Color.FromArgb(160, textColor), 1.0F)
                        focusPen.DashStyle = DashStyle.Dot
                        g.DrawPath(focusPen, focusPath)
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' Paint errors are passed to Log instead of propagating out of the paint cycle. At
            ' design time they are silent.
            If Not DesignMode Then
                Log("!!DonateButton.OnPaint: " & ex.Message)
            End If
        End Try
    End Sub

    Private Sub DrawContent(g As Graphics, bounds As RectangleF, textColor As Color, heartColor As Color)
        ' Sizes scale with the pill height. At 150x40 the height is 38, giving text of 15.96px, a
        ' heart 15.2 high and 16.72 wide, and an 8.36px gap, with the text's floor at 8px.
        Dim textHeight As Single = Math.Max(8.0F, bounds.Height * TextHeightFraction)
        Dim heartHeight As Single = bounds.Height * HeartHeightFraction
        Dim heartWidth As Single = heartHeight * 1.1F
        Dim gap As Single = bounds.Height * HeartTextGapFraction

        Using font As New Font("Segoe UI", textHeight, FontStyle.Bold, GraphicsUnit.Pixel)
            ' The typographic format adds no padding, so the measured width matches the drawn
            ' width and the heart-plus-text block is centred exactly.
            Dim format As New StringFormat(StringFormat.GenericTypographic)
            Try
                format.FormatFlags = format.FormatFlags Or StringFormatFlags.NoWrap
                Dim textSize As SizeF = g.MeasureString(Text, font, PointF.Empty, format)
                Dim contentWidth As Single = heartWidth + gap + textSize.Width
                ' The combined heart, gap and text width is centred as one block. Long text makes
                ' left smaller than bounds.X, so the content overflows both sides equally.
                Dim left As Single = bounds.X + (bounds.Width - contentWidth) / 2.0F
                Dim centerY As Single = bounds.Y + bounds.Height / 2.0F

                Using heartPath As GraphicsPath = CreateHeart(New RectangleF(left, centerY - heartHeight / 2.0F, heartWidth, heartHeight))
                    Using heartBrush As New SolidBrush(heartColor)
                        g.FillPath(heartBrush, heartPath)
                    End Using
                End Using

                Dim textLeft As Single = left + heartWidth + gap
                Dim textTop As Single = centerY - textSize.Height / 2.0F
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit

                ' Only dark text gets a faint white shadow 1px lower. DarkTextColor scores about
                ' 0.14, while white text scores 1 and gets none.
                If Luminance(textColor) < 0.5 Then
                    Using shadowBrush As New SolidBrush(Color.FromArgb(70, Color.White))
                        g.DrawString(Text, font, shadowBrush, textLeft, textTop + 1, format)
                    End Using
                End If

                Using textBrush As New SolidBrush(textColor)
                    g.DrawString(Text, font, textBrush, textLeft, textTop, format)
                End Using
            Finally
                format.Dispose()
            End Try
        End Using
    End Sub

    Private Shared Function CreatePill(bounds As RectangleF) As GraphicsPath
        Dim path As New GraphicsPath
        ' The shorter side sets the arc diameter, so the ends are full semicircles. Tiny bounds
        ' fall back to a plain rectangle.
        Dim diameter As Single = Math.Min(bounds.Height, bounds.Width)

        If diameter <= 1.0F Then
            path.AddRectangle(bounds)
            Return path
        End If

        ' The left arc sweeps 180° from the bottom through the left to the top, and the right arc
        ' from the top through the right to the bottom. The path adds the straight top edge
        ' between them, and CloseFigure adds the bottom edge.
        path.AddArc(bounds.X, bounds.Y, diameter, diameter, 90, 180)
        path.AddArc(bounds.Right - diameter, bounds.Y, diameter, diameter, 270, 180)
        path.CloseFigure()

        Return path
    End Function

    Private Shared Function CreateHeart(bounds As RectangleF) As GraphicsPath
        Dim path As New GraphicsPath
        Dim x As Single = bounds.X
        Dim y As Single = bounds.Y
        Dim width As Single = bounds.Width
        Dim height As Single = bounds.Height

        ' The heart is built from four cubic Béziers mirrored about the vertical centre line
        ' (0.42↔0.58, 0.38↔0.62). They run from the top divot 28% down, around each lobe, to the
        ' bottom point. Control points above y let the lobes bulge slightly past the top of the
        ' bounds.
        Dim bottom As New PointF(x + width / 2.0F, y + height)
        Dim divot As New PointF(x + width / 2.0F, y + height * 0.28F)

        path.AddBezier(
            divot, New PointF(x + width * 0.42F, y - height * 0.12F), New PointF(x, y - height * 0.02F), New PointF(x, y + height * 0.34F))
        path.AddBezier(
            New PointF(x, y + height * 0.34F), New PointF(x, y + height * 0.62F), New PointF(x + width * 0.38F, y + height * 0.8F), bottom)
        path.AddBezier(
            bottom, New PointF(x + width * 0.62F, y + height * 0.8F), New PointF(x + width, y + height * 0.62F), New PointF(x + width, y + height * 0.34F))
        path.AddBezier(
            New PointF(x + width, y + height * 0.34F), New PointF(x + width, y - height * 0.02F), New PointF(x + width * 0.58F, y - height * 0.12F), divot)
        path.CloseFigure()

        Return path
    End Function

End Class
