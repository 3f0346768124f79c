' Part of the web stand-in (see Program.vb): where a satellite of data/tle.txt is at a given time, for the ISS position
' service. A two-body orbit from the element set, with the secular drift of the node and perigee that the
' Earth's flattening (J2) causes. The mean anomaly advances at the element set's mean motion, as in SGP4 to first order,
' so this stays within some tens of kilometres of the program's SGP4 (the data's sets have no drag term).
Friend NotInheritable Class Orbit

    Private Const Mu As Double = 398600.4418          ' km³/s²
    Private Const EarthRadiusKm As Double = 6378.137
    Private Const J2 As Double = 0.00108262998905
    Private Const Deg As Double = Math.PI / 180.0

    Public Name As String
    Public CatalogNumber As Integer
    Public Line1 As String
    Public Line2 As String
    Private _epochUtc As DateTime
    Private _inclination, _node, _eccentricity, _perigee, _meanAnomaly, _meanMotion As Double   ' radians, rad/s

    Public Shared Function Parse(name As String, line1 As String, line2 As String) As Orbit
        Dim ic As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim year As Integer = CInt(line1.Substring(18, 2))
        Dim day As Double = Double.Parse(line1.Substring(20, 12), ic)
        Return New Orbit With {
            .Name = name.Trim(), .Line1 = line1, .Line2 = line2,
            .CatalogNumber = CInt(line1.Substring(2, 5)),
            ._epochUtc = New DateTime(If(year < 57, 2000 + year, 1900 + year), 1, 1, 0, 0, 0, DateTimeKind.Utc).AddDays(day - 1),
            ._inclination = Double.Parse(line2.Substring(8, 8), ic) * Deg,
            ._node = Double.Parse(line2.Substring(17, 8), ic) * Deg,
            ._eccentricity = Double.Parse("0." & line2.Substring(26, 7).Trim(), ic),
            ._perigee = Double.Parse(line2.Substring(34, 8), ic) * Deg,
            ._meanAnomaly = Double.Parse(line2.Substring(43, 8), ic) * Deg,
            ._meanMotion = Double.Parse(line2.Substring(52, 11), ic) * 2 * Math.PI / 86400.0}
    End Function

    ''' <summary>The sub-satellite point (geocentric latitude), the height above the ellipsoid and the speed (km/s).</summary>
    Public Sub PositionAt(whenUtc As DateTime, ByRef latitude As Double, ByRef longitude As Double,
                          ByRef altitudeKm As Double, ByRef speedKmS As Double, ByRef eci As Double())
        Dim a As Double = (Mu / (_meanMotion * _meanMotion)) ^ (1.0 / 3.0)
        Dim e As Double = _eccentricity
        Dim p As Double = a * (1 - e * e)
        Dim drift As Double = 1.5 * J2 * (EarthRadiusKm / p) ^ 2 * _meanMotion
        Dim sinI As Double = Math.Sin(_inclination)
        Dim t As Double = (whenUtc - _epochUtc).TotalSeconds
        Dim node As Double = _node - drift * Math.Cos(_inclination) * t
        Dim perigee As Double = _perigee + drift * (2 - 2.5 * sinI * sinI) * t
        Dim m As Double = (_meanAnomaly + _meanMotion * t) Mod (2 * Math.PI)

        Dim ecc As Double = m   ' Kepler's equation by Newton's method
        For i As Integer = 1 To 10
            ecc -= (ecc - e * Math.Sin(ecc) - m) / (1 - e * Math.Cos(ecc))
        Next
        Dim trueAnomaly As Double = 2 * Math.Atan2(Math.Sqrt(1 + e) * Math.Sin(ecc / 2), Math.Sqrt(1 - e) * Math.Cos(ecc / 2))
        Dim r As Double = a * (1 - e * Math.Cos(ecc))
        Dim u As Double = perigee + trueAnomaly
        eci = {r * (Math.Cos(node) * Math.Cos(u) - Math.Sin(node) * Math.Sin(u) * Math.Cos(_inclination)),
               r * (Math.Sin(node) * Math.Cos(u) + Math.Cos(node) * Math.Sin(u) * Math.Cos(_inclination)),
               r * Math.Sin(u) * sinI}

        latitude = Math.Atan2(eci(2), Math.Sqrt(eci(0) * eci(0) + eci(1) * eci(1))) / Deg
        longitude = Wrap180(Math.Atan2(eci(1), eci(0)) / Deg - SiderealDegrees(whenUtc))
        altitudeKm = r - EarthRadiusKm * (1 - Math.Sin(latitude * Deg) ^ 2 / 298.257)
        speedKmS = Math.Sqrt(Mu * (2 / r - 1 / a))
    End Sub

    ''' <summary>Greenwich mean sidereal time in degrees.</summary>
    Public Shared Function SiderealDegrees(whenUtc As DateTime) As Double
        Return (280.46061837 + 360.98564736629 * DaysSinceJ2000(whenUtc)) Mod 360.0
    End Function

    ''' <summary>Unit vector to the Sun in the same frame (low-precision solar position).</summary>
    Public Shared Function SunDirection(whenUtc As DateTime) As Double()
        Dim n As Double = DaysSinceJ2000(whenUtc)
        Dim g As Double = (357.528 + 0.9856003 * n) * Deg
        Dim lambda As Double = (280.46 + 0.9856474 * n) * Deg + (1.915 * Math.Sin(g) + 0.02 * Math.Sin(2 * g)) * Deg
        Dim obliquity As Double = (23.439 - 0.0000004 * n) * Deg
        Return {Math.Cos(lambda), Math.Cos(obliquity) * Math.Sin(lambda), Math.Sin(obliquity) * Math.Sin(lambda)}
    End Function

    Public Shared Function Wrap180(degrees As Double) As Double
        degrees = degrees Mod 360.0
        If degrees > 180 Then degrees -= 360
        If degrees < -180 Then degrees += 360
        Return degrees
    End Function

    Private Shared Function DaysSinceJ2000(whenUtc As DateTime) As Double
        Return (whenUtc - New DateTime(2000, 1, 1, 12, 0, 0, DateTimeKind.Utc)).TotalDays
    End Function

End Class
