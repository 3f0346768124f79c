''' <summary>
''' Represents an ISS (RS0ISS) position fix as reported via an APRS item packet.
''' </summary>
Public NotInheritable Class IssPosition

    ''' <summary>
    ''' The values are set only in the constructor, so an instance never changes after it is built.
    ''' </summary>
    Public ReadOnly Property Latitude As Double
    Public ReadOnly Property Longitude As Double
    Public ReadOnly Property AltitudeKm As Double
    Public ReadOnly Property VelocityKmh As Double
    Public ReadOnly Property FootprintDiameterKm As Double
    Public ReadOnly Property FixTimeUtc As Date
    Public ReadOnly Property ReceivedUtc As Date
    Public ReadOnly Property Visibility As String

    Public Sub New(latitude As Double,
                   longitude As Double,
                   altitudeKm As Double,
                   velocityKmh As Double,
                   footprintDiameterKm As Double,
                   fixTimeUtc As Date,
                   receivedUtc As Date,
                   visibility As String)
        Me.Latitude = latitude
        Me.Longitude = longitude
        Me.AltitudeKm = altitudeKm
        Me.VelocityKmh = velocityKmh
        Me.FootprintDiameterKm = footprintDiameterKm
        Me.FixTimeUtc = fixTimeUtc
        Me.ReceivedUtc = receivedUtc
        ' A null visibility is stored as an empty string, so readers never see Nothing.
        Me.Visibility = If(visibility, String.Empty)
    End Sub

    ''' <summary>Footprint (sphere-horizon) radius in km used for the vicinity circle.
    ''' Uses the reported footprint diameter when present, falling back to the
    ''' geometric horizon radius derived from the ISS altitude.</summary>
    Public ReadOnly Property FootprintRadiusKm As Double
        Get
            ' A zero or negative diameter is treated as "not reported". For example, 4500 km gives
            ' a 2250 km radius, while 0 falls back to the altitude-based value.
            If FootprintDiameterKm > 0 Then Return FootprintDiameterKm / 2.0
            Return IssGeometry.HorizonRadiusKm(AltitudeKm)
        End Get
    End Property

End Class
