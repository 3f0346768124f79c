Public NotInheritable Class AdsbGeo
    Private Const EarthRadiusNauticalMiles As Double = 3440.065R
    Private Const DegreesToRadians As Double = Math.PI / 180.0R
    Private Const NauticalMilesPerDegreeOfLatitude As Double = 60.0R

    ''' <summary>
    ''' The private constructor stops instances being made, so the shared methods are the only way
    ''' to use the class.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Distance in nautical miles between two latitude/longitude positions (Haversine formula).
    ''' </summary>
    Public Shared Function DistanceNauticalMiles(latitude1 As Double, longitude1 As Double, latitude2 As Double, longitude2 As Double) As Double
        Dim deltaLatitude As Double = (latitude2 - latitude1) * DegreesToRadians
        Dim deltaLongitude As Double = (longitude2 - longitude1) * DegreesToRadians
        ' The deltas are in radians, and the cosines of both latitudes scale the longitude term.
        ' For one degree of latitude along one meridian the term is sin²(0.00873) ≈ 7.6e-5, and
        ' its root gives 0.00873 rad, about 60.04 nm.
        Dim haversine As Double = Math.Pow(Math.Sin(deltaLatitude / 2.0R), 2.0R) + Math.Cos(latitude1 * DegreesToRadians) * Math.Cos(latitude2 * DegreesToRadians) * Math.Pow(Math.Sin(deltaLongitude / 2.0R), 2.0R)
        ' Capping the root at 1 stops rounding error on nearly opposite points from pushing Asin
        ' outside its domain, where it would return NaN.
        Return (2.0R * EarthRadiusNauticalMiles) * Math.Asin(Math.Min(1.0R, Math.Sqrt(haversine)))
    End Function

    ''' <summary>
    ''' Calculate a point offset from a latitude/longitude by a given distance and bearing.
    ''' Accurate enough for rendering a "heading ray"; not for navigation.
    ''' </summary>
    Public Shared Sub OffsetPoint(latitude As Double, longitude As Double, distanceNauticalMiles As Double, bearingDegrees As Double,
                                  ByRef resultLatitude As Double, ByRef resultLongitude As Double)
        Dim bearingRadians As Double = bearingDegrees * DegreesToRadians
        ' Bearing runs clockwise from north: cosine gives the north part and sine the east part,
        ' so 90 degrees moves only east.
        Dim northDelta As Double = distanceNauticalMiles * Math.Cos(bearingRadians)
        Dim eastDelta As Double = distanceNauticalMiles * Math.Sin(bearingRadians)
        resultLatitude = latitude + (northDelta / NauticalMilesPerDegreeOfLatitude)
        ' The earth is treated as locally flat, so a degree of longitude shrinks with the cosine
        ' of the start latitude. At 60° a 10 nm step east adds 10 / (60 × 0.5) = 0.33°. The 0.01
        ' floor avoids division by zero at the poles.
        Dim longitudeScale As Double = Math.Max(0.01, Math.Cos(latitude * DegreesToRadians))
        resultLongitude = longitude + (eastDelta / (NauticalMilesPerDegreeOfLatitude * longitudeScale))
    End Sub

End Class
