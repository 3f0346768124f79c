Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' The pin left on the map for an address-search result, with the found address as its tooltip.
''' Only one is ever shown: placing a new pin removes the previous one. Clicking it opens no menu.
''' </summary>
Public NotInheritable Class AddressMarker
    Inherits GMapMarker

    Private Const OverlayId As String = "addressSearch"
    Private Const HeadRadius As Integer = 7
    Private Const StemLength As Integer = 10

    Public Sub New(position As PointLatLng, label As String)
        MyBase.New(position)
        Size = New Size(HeadRadius * 2, HeadRadius * 2 + StemLength)
        ' The tip of the stem sits on the map point.
        Offset = New Point(-HeadRadius, -(HeadRadius * 2 + StemLength))
        ToolTipMode = MarkerTooltipMode.OnMouseOver
        ToolTipText = label
    End Sub

    ''' <summary>Puts the pin at the position, on an overlay of its own created on first use.</summary>
    Public Shared Sub PlaceMarker(map As GMapControl, position As PointLatLng, label As String)
        Dim overlay As GMapOverlay = map.Overlays.FirstOrDefault(Function(o) o.Id = OverlayId)
        If overlay Is Nothing Then
            overlay = New GMapOverlay(OverlayId)
            map.Overlays.Add(overlay)
        End If
        For Each previous As GMapMarker In overlay.Markers.ToList()
            overlay.Markers.Remove(previous)
            previous.Dispose()
        Next
        overlay.Markers.Add(New AddressMarker(position, label))
    End Sub

    Public Overrides Sub OnRender(g As Graphics)
        Dim x As Integer = LocalPosition.X
        Dim y As Integer = LocalPosition.Y
        Using stem As New Pen(Color.FromArgb(120, 20, 20), 2.0F)
            g.DrawLine(stem, x + HeadRadius, y + HeadRadius * 2, x + HeadRadius, y + HeadRadius * 2 + StemLength)
        End Using
        Using head As New SolidBrush(Color.Crimson)
            g.FillEllipse(head, x, y, HeadRadius * 2, HeadRadius * 2)
        End Using
        Using border As New Pen(Color.White, 1.5F)
            g.DrawEllipse(border, x, y, HeadRadius * 2, HeadRadius * 2)
        End Using
    End Sub
End Class
