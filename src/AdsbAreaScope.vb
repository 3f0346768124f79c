''' <summary>
''' Pairs an area's position and radius with an AdsbFilterProfile.
''' </summary>
Public NotInheritable Class AdsbAreaScope
    Public Property Id As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property RadiusNauticalMiles As Double
    Public Property Profile As AdsbFilterProfile

    Public Function Contains(ByVal pointLatitude As Double, ByVal pointLongitude As Double) As Boolean
        ' Unlike AdsbArea.Contains, this compares against the radius exactly as stored, with no
        ' clamping to 1..250 nm.
        Return AdsbGeo.DistanceNauticalMiles(Me.Latitude, Me.Longitude, pointLatitude, pointLongitude) <= RadiusNauticalMiles
    End Function
End Class
