''' <summary>
''' An area of interest that AdsbAreaStore keeps. A new instance gets a fresh Id made of 32 hex
''' digits with no hyphens (the "N" format) and a radius of 25 nm.
''' </summary>
Public NotInheritable Class AdsbArea
    Public Const MaxRadiusNauticalMiles As Double = 250.0
    Public Const MinRadiusNauticalMiles As Double = 1.0
    Public Const DefaultRadiusNauticalMiles As Double = 25.0

    Public Property Id As String = Guid.NewGuid().ToString("N")
    Public Property Name As String = String.Empty
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property RadiusNauticalMiles As Double = DefaultRadiusNauticalMiles
    Public Property IsEnabled As Boolean = True
    Public Property PresetName As String = String.Empty
    Public Property MaxAltitudeFeet As Integer?
    Public Property SourceId As String = String.Empty

    ''' <summary>
    ''' Shallow copy. Every property is a string, a number or a nullable integer, so the copy shares
    ''' nothing mutable with the original.
    ''' </summary>
    Public Function Clone() As AdsbArea
        Return CType(MemberwiseClone(), AdsbArea)
    End Function

    Public ReadOnly Property ClampedRadiusNauticalMiles As Double
        Get
            ' Clamps the radius to 1..250 nm, so a stored 400 acts as 250 and a stored 0.3 acts as
            ' 1. The stored value itself is left unchanged.
            Return Math.Min(MaxRadiusNauticalMiles, Math.Max(MinRadiusNauticalMiles, RadiusNauticalMiles))
        End Get
    End Property

    Public Function Contains(ByVal pointLatitude As Double, ByVal pointLongitude As Double) As Boolean
        ' A point exactly on the clamped boundary counts as inside.
        Return AdsbGeo.DistanceNauticalMiles(Me.Latitude, Me.Longitude, pointLatitude, pointLongitude) <= ClampedRadiusNauticalMiles
    End Function
End Class
