' Draws a map marker as an 8-by-8 pixel dot with a white outline, centred on its geographic
' position: the constructor sets its size, centring offset and default colour, and OnRender paints
' both layers.
Imports System.Drawing
Imports GMap.NET
Imports GMap.NET.WindowsForms

Friend Class TrackDotMarker
    Inherits GMapMarker

    Private Const DotRadius As Integer = 4   ' half of 8x8 total

    ''' <summary>
    ''' The fill colour of this dot. Defaults to Settings.mapGPXTrackColor.
    ''' </summary>
    Public Property DotColor As Color

    Public Sub New(pos As PointLatLng)
        MyBase.New(pos)
        Size = New Size(DotRadius * 2, DotRadius * 2)
        ' Shifting up and left by the radius (4 px) puts the dot's centre on the point.
        Offset = New Point(-DotRadius, -DotRadius)
        DotColor = My.Settings.mapGPXTrackColor
    End Sub

    Public Overrides Sub OnRender(g As System.Drawing.Graphics)
        Try
            Dim x As Single = LocalPosition.X
            Dim y As Single = LocalPosition.Y
            Using fill As New SolidBrush(DotColor)
                g.FillEllipse(fill, x, y, DotRadius * 2, DotRadius * 2)
            End Using
            ' Drawn after the fill so the white outline stays on top.
            Using border As New Pen(Color.White, 1.5F)
                g.DrawEllipse(border, x, y, DotRadius * 2, DotRadius * 2)
            End Using
        Catch
        End Try
    End Sub
End Class
