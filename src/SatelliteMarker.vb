Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' A satellite map marker drawn as a small TX satellite: a body with two solar panels in the
''' satellite's own color, outlined for contrast on a demanding basemap.
''' The name sits to the right of the drawing as an outlined map label centered on the body.
''' </summary>
Public NotInheritable Class SatelliteMarker
    Inherits GMapMarker

    ''' <summary>Prefix for the marker Tag, followed by the Norad id.</summary>
    Public Const TagPrefix As String = "sat:"

    ''' <summary>
    ''' Side of the square hit-test area in pixels. The icon is drawn centred inside it.
    ''' </summary>
    Private Const HitSize As Integer = 32

    ''' <summary>Uniform scale applied to the glyph.</summary>
    Private Const Scale As Single = 1.2F

    ''' <summary>Half the center body's side length (symmetric icon).</summary>
    Private Const BodyHalf As Single = 3.5F

    ''' <summary>Horizontal extent of a solar panel.</summary>
    Private Const PanelWidth As Single = 7.0F

    ''' <summary>Half the vertical extent of a solar panel.</summary>
    Private Const PanelHalfHeight As Single = 5.0F

    ''' <summary>Gap between the body and a solar panel, bridged by a strut.</summary>
    Private Const PanelGap As Single = 1.5F

    ''' <summary>Gap between a panel's outer edge and the start of the name label.</summary>
    Private Const LabelGap As Single = 4.0F

    ''' <summary>
    ''' Every GDI object here is owned by the marker and released in Dispose. Only _panelBrush
    ''' depends on the constructor's colour.
    ''' </summary>
    Private ReadOnly _outlinePen As New Pen(Color.FromArgb(255, 25, 25, 30), 1.0F)
    Private ReadOnly _bodyBrush As New SolidBrush(Color.White)
    Private ReadOnly _panelBrush As SolidBrush
    Private ReadOnly _labelFont As New Font("Segoe UI", 8.0F, FontStyle.Bold)
    Private ReadOnly _labelBrush As New SolidBrush(Color.FromArgb(255, 25, 25, 30))
    Private ReadOnly _labelHaloBrush As New SolidBrush(Color.White)
    Private ReadOnly _label As String

#Region "properties"
    Private _NoradId As Integer
    Public ReadOnly Property NoradId As Integer
        Get
            Return _NoradId
        End Get
    End Property
#End Region

    ''' <param name="noradId">The Norad Catalog ID, put in the marker Tag for hit-testing.</param>
    ''' <param name="name">Full satellite name; only the call sign is used for the label.</param>
    ''' <param name="color">Satellite identifier color (solar panels + orbit lines).</param>
    Public Sub New(ByVal noradId As Integer, ByVal name As String, ByVal color As Color, ByVal position As PointLatLng)
        MyBase.New(position)

        _NoradId = noradId
        ' The label is computed once; the full name is not kept.
        _label = ShortName(name)

        _panelBrush = New SolidBrush(color)

        ' The hit-test area is centered on the node; OnRender centers the visuals in it.
        Me.Size = New Size(HitSize, HitSize)
        ' Offsets by -16, -16 so the 32-pixel square is centred on the geographic point rather
        ' than hanging below and to the right of it.
        Me.Offset = New Point(-(HitSize \ 2), -(HitSize \ 2))
        ' For example, id 43017 gives the tag "sat:43017".
        Me.Tag = TagPrefix & noradId.ToString

        Me.ToolTipMode = MarkerTooltipMode.OnMouseOver

        _outlinePen.LineJoin = Drawing2D.LineJoin.Round
    End Sub

    ''' <summary>The call sign: the bare name if no parenthesised handle, else what's inside the parentheses.</summary>
    Friend Shared Function ShortName(ByVal name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return String.Empty

        ' The last "(" and ")" are used. "FOX-1B (AO-91)" yields "AO-91". "X ()" and "X )(" both
        ' fall through to the trimmed whole name, because the first has nothing inside the
        ' parentheses and the second has them in the wrong order.
        Dim open As Integer = name.LastIndexOf("("c)
        Dim close As Integer = name.LastIndexOf(")"c)
        If open >= 0 AndAlso close > open + 1 Then
            Return name.Substring(open + 1, close - open - 1).Trim
        Else
            Return name.Trim
        End If
    End Function

    Public Overrides Sub OnRender(ByVal g As System.Drawing.Graphics)
        ' Center of the drawing: the marker's local position (the node point) lifted to the centre.
        Dim cx As Single = LocalPosition.X + (HitSize \ 2)
        Dim cy As Single = LocalPosition.Y + (HitSize \ 2)

        Dim previousSmoothing As Drawing2D.SmoothingMode = g.SmoothingMode
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' Saving and restoring the state keeps the translate and scale from leaking into whatever
        ' the map draws next.
        Dim state As Drawing2D.GraphicsState = g.Save()
        Try
            g.TranslateTransform(cx, cy)
            g.ScaleTransform(Scale, Scale)

            ' The two solar panels: horizontal slabs centered on the node, in the satellite's color,
            ' each outlined.
            Dim leftPanel As New RectangleF(-(BodyHalf + PanelGap + PanelWidth), -PanelHalfHeight, PanelWidth, 2 * PanelHalfHeight)
            Dim rightPanel As New RectangleF(BodyHalf + PanelGap, -PanelHalfHeight, PanelWidth, 2 * PanelHalfHeight)
            For Each panel As RectangleF In {leftPanel, rightPanel}
                g.FillRectangle(_panelBrush, panel)
                g.DrawRectangle(_outlinePen, panel.X, panel.Y, panel.Width, panel.Height)
            Next

            ' Solar panel struts, horizontal dashes from the panel to the body
            g.DrawLine(_outlinePen, -BodyHalf, 0, -(BodyHalf + PanelGap), 0)
            g.DrawLine(_outlinePen, BodyHalf, 0, BodyHalf + PanelGap, 0)

            ' Then draw a center body white square, symmetric shape
            Dim bodyRect As New RectangleF(-BodyHalf, -BodyHalf, 2 * BodyHalf, 2 * BodyHalf)
            ' The body is drawn last so its fill covers the inner ends of the struts.
            g.FillRectangle(_bodyBrush, bodyRect)
            g.DrawRectangle(_outlinePen, bodyRect.X, bodyRect.Y, bodyRect.Width, bodyRect.Height)
        Finally
            g.Restore(state)
        End Try

        ' The name label, drawn at full size off the zoomed transform, outlined on every side.
        Try
            ' The label starts at cx + 12 × 1.2 + 4 = cx + 18.4, beyond the 16-pixel half-width of
            ' the hit square. It is drawn after Restore, so it is not scaled.
            If Me._label.Length > 0 Then DrawLabel(g, cx + (BodyHalf + PanelGap + PanelWidth) * Scale + LabelGap, cy)
        Finally
            g.SmoothingMode = previousSmoothing
        End Try
    End Sub

    ''' <summary>Draws the name label starting at <paramref name="left"/>, vertically centered, with a white halo.</summary>
    Private Sub DrawLabel(ByVal g As System.Drawing.Graphics, ByVal left As Single, ByVal centerY As Single)
        Dim previousHint As System.Drawing.Text.TextRenderingHint = g.TextRenderingHint
        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
        Try
            ' Subtracting half the font's line height centres the text on the icon's middle.
            Dim textY As Single = centerY - _labelFont.GetHeight(g) / 2
            ' The halo is the text drawn at the eight one-pixel offsets around it, with (0,0)
            ' skipped. The dark text then goes on top.
            For dx As Single = -1 To 1
                For dy As Single = -1 To 1
                    If dx <> 0 OrElse dy <> 0 Then
                        g.DrawString(_label, _labelFont, _labelHaloBrush, left + dx, textY + dy)
                    End If
                Next
            Next
            g.DrawString(_label, _labelFont, _labelBrush, left, textY)
        Finally
            g.TextRenderingHint = previousHint
        End Try
    End Sub

    ''' <summary>
    ''' Releases all six GDI objects created by this marker before the base cleanup runs.
    ''' </summary>
    Public Overrides Sub Dispose()
        _outlinePen.Dispose()
        _bodyBrush.Dispose()
        _panelBrush.Dispose()
        _labelFont.Dispose()
        _labelBrush.Dispose()
        _labelHaloBrush.Dispose()
        MyBase.Dispose()
    End Sub

End Class
