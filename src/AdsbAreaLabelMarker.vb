Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' A map marker that draws an area's name as a rounded white tag, centred horizontally just below
''' the marker position. AreaId carries the identifier of the area it belongs to.
''' </summary>
Public NotInheritable Class AdsbAreaLabelMarker
    Inherits GMapMarker

    ''' <summary>
    ''' Gap in pixels between the marker position and the top edge of the tag.
    ''' </summary>
    Private Const TagOffsetY As Integer = 6
    Private Const TagPaddingX As Single = 6.0F
    Private Const TagPaddingY As Single = 2.0F
    Private Const TagCornerRadius As Single = 5.0F

    Public ReadOnly Property AreaId As String

    Private ReadOnly _text As String
    ''' <summary>
    ''' Each marker creates its own drawing resources and releases them in Dispose.
    ''' </summary>
    Private ReadOnly _font As New Font("Segoe UI", 9.0F, FontStyle.Bold)
    Private ReadOnly _textBrush As New SolidBrush(Color.Black)
    Private ReadOnly _tagBrush As New SolidBrush(Color.FromArgb(240, 255, 255, 255))
    Private ReadOnly _tagPen As New Pen(Color.FromArgb(190, 70, 70, 70), 1.0F)
    ''' <summary>
    ''' A typographic format with no wrapping, so the width measured in the constructor matches the
    ''' single line that is drawn.
    ''' </summary>
    Private ReadOnly _format As New StringFormat(StringFormat.GenericTypographic) With {
        .FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.MeasureTrailingSpaces,
        .Trimming = StringTrimming.EllipsisCharacter
    }

    Public Sub New(ByVal markerPosition As PointLatLng, ByVal text As String, ByVal areaIdentifier As String)
        MyBase.New(markerPosition)
        _text = text
        Me.AreaId = areaIdentifier

        Dim measuredTextSize As SizeF = New SizeF(0, 0)
        If Not String.IsNullOrEmpty(_text) Then
            ' Measures with a Graphics for the desktop window because no map Graphics exists
            ' during construction. The result fixes the marker size for its whole lifetime.
            Using gfx As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                gfx.TextRenderingHint = TextRenderingHint.AntiAlias
                measuredTextSize = gfx.MeasureString(_text, _font, PointF.Empty, _format)
            End Using
        End If

        ' The size is the text plus padding on each side. Text measuring 60.3 x 15.2 gives
        ' ceil(72.3) = 73 by ceil(19.2) = 20 pixels. An empty name leaves a 12 x 4 marker that
        ' draws nothing.
        Dim markerWidth As Integer = CInt(Math.Ceiling(measuredTextSize.Width + (TagPaddingX * 2)))
        Dim markerHeight As Integer = CInt(Math.Ceiling(measuredTextSize.Height + (TagPaddingY * 2)))
        Size = New Size(markerWidth, markerHeight)
        ' The negative half-width centres the tag on the position, and the positive Y moves it
        ' below. For width 73 the offset is (-36, 6), since 73 \ 2 = 36.
        Offset = New Point(-markerWidth \ 2, TagOffsetY)
        ToolTipMode = MarkerTooltipMode.Never
        IsHitTestVisible = True
    End Sub

    Public Overrides Sub OnRender(ByVal g As Graphics)
        If String.IsNullOrEmpty(_text) Then Return

        ' The map's rendering settings are saved here and restored in Finally, even if drawing
        ' throws.
        Dim previousTextRenderingHint As TextRenderingHint = g.TextRenderingHint
        Dim previousSmoothingMode As SmoothingMode = g.SmoothingMode
        Try
            g.TextRenderingHint = TextRenderingHint.AntiAlias
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' The text origin is inset by the same padding used for sizing, so the text sits
            ' inside the tag.
            Dim tagX As Single = LocalPosition.X + TagPaddingX
            Dim tagY As Single = LocalPosition.Y + TagPaddingY
            Dim tagBounds As New RectangleF(LocalPosition.X, LocalPosition.Y, Size.Width, Size.Height)
            Using path As New GraphicsPath()
                Dim cornerDiameter As Single = TagCornerRadius * 2.0F
                ' Adds four quarter arcs clockwise from the top-left. GraphicsPath joins
                ' consecutive arcs with lines, and those lines form the straight edges.
                path.AddArc(tagBounds.X, tagBounds.Y, cornerDiameter, cornerDiameter, 180.0F, 90.0F)
                path.AddArc(tagBounds.Right - cornerDiameter, tagBounds.Y, cornerDiameter, cornerDiameter, 270.0F, 90.0F)
                path.AddArc(tagBounds.Right - cornerDiameter, tagBounds.Bottom - cornerDiameter, cornerDiameter, cornerDiameter, 0.0F, 90.0F)
                path.AddArc(tagBounds.X, tagBounds.Bottom - cornerDiameter, cornerDiameter, cornerDiameter, 90.0F, 90.0F)
                path.CloseFigure()
                g.FillPath(_tagBrush, path)
                g.DrawPath(_tagPen, path)
            End Using

            g.DrawString(_text, _font, _textBrush, tagX, tagY, _format)
        Finally
            g.TextRenderingHint = previousTextRenderingHint
            g.SmoothingMode = previousSmoothingMode
        End Try
    End Sub

    ''' <summary>
    ''' Releases the GDI+ objects this marker created, then runs the base disposal.
    ''' </summary>
    Public Overrides Sub Dispose()
        _font.Dispose()
        _textBrush.Dispose()
        _tagBrush.Dispose()
        _tagPen.Dispose()
        _format.Dispose()
        MyBase.Dispose()
    End Sub
End Class
