''' <summary>
''' Routines that turn a satellite's position in the TEME frame, as given by
''' <see cref="Sgp4Propagator"/>, into a point on the WGS-84 ellipsoid, and that
''' give the look angles from a ground station.
''' </summary>
Friend NotInheritable Class SatelliteGeodesy

    ''' <summary>
    ''' Converts propagated TEME positions into map coordinates and gives look angles from a ground
    ''' station. TemeToGeodetic turns a UTC time into a Julian date, then into Greenwich Mean
    ''' Sidereal Time. It rotates the position about z by that angle into the Earth-fixed frame and
    ''' iterates from there to geodetic latitude, longitude and altitude on WGS-84. LookAngles takes
    ''' such a sub-satellite point and altitude plus a station position, lifts both back to
    ''' Earth-fixed co-ordinates through GeodeticToEarthFixed, and resolves their difference into
    ''' east, north and up. Every member is shared and keeps no state, so calls may come in any
    ''' order.
    ''' </summary>
    Private Sub New()
        ' There is no need to instantiate this class.
    End Sub

    ''' <summary>The WGS-84 reference ellipsoid's equatorial radius, in km.</summary>
    Private Const EquatorialRadiusKm As Double = 6378.137

    ''' <summary>The WGS-84 reference ellipsoid's flattening.</summary>
    Private Const Flattening As Double = 1 / 298.257223563

    Private Const TwoPi As Double = 2 * Math.PI

    ''' <summary>The largest number of iterations allowed for the conversion.</summary>
    Private Const MaximumIterations As Integer = 10

    ''' <summary>The Julian date of the OLE Automation date zero (30 December 1899).</summary>
    Private Const JulianDateOfOADateZero As Double = 2415018.5

    ''' <summary>The Julian date of the J2000.0 epoch.</summary>
    Private Const JulianDateOfJ2000 As Double = 2451545.0

    ''' <summary>The number of days in a Julian century.</summary>
    Private Const DaysPerJulianCentury As Double = 36525.0

    ''' <summary>
    ''' Converts a <see cref="DateTime"/> to its Julian date — the number of days
    ''' (fractional) since noon, 1 January 4713 BC.
    ''' </summary>
    Friend Shared Function JulianDate(utc As DateTime) As Double
        ' OADate counts days from midnight at the OLE zero, so adding that instant's Julian date
        ' gives the Julian date; for example noon at J2000 has OADate 36526.5, and 36526.5 +
        ' 2415018.5 = 2451545.0. ToOADate does not look at the value's Kind, so the caller has to
        ' pass UTC.
        Return utc.ToOADate() + JulianDateOfOADateZero
    End Function

    ''' <summary>
    ''' The Greenwich Mean Sidereal Time at the given Julian date in Universal
    ''' Time, in radians between 0 and 2π.
    ''' </summary>
    ''' <remarks>The polynomial gives the angle in seconds of time.</remarks>
    Friend Shared Function GreenwichSiderealTime(julianDateUt1 As Double) As Double
        ' t is in Julian centuries from J2000: zero at that epoch and negative before it.
        Dim t As Double = (julianDateUt1 - JulianDateOfJ2000) / DaysPerJulianCentury
        ' The cubic gives seconds of time; dividing by 240 turns seconds into degrees, since a
        ' full 360° turn is 86400 s, and π/180 turns degrees into radians. At t = 0 it gives
        ' 67310.54841 s, about 280.46°.
        Dim angle As Double = ((-0.0000062 * t ^ 3 + 0.093104 * t ^ 2 + 3164400184.812866 * t + 67310.54841) * Math.PI / 180 / 240) Mod TwoPi
        ' Mod on a Double keeps the sign of the dividend, so dates before J2000 can leave a
        ' negative remainder; adding 2π brings it into [0, 2π).
        If angle < 0 Then
            angle += TwoPi
        End If
        Return angle
    End Function

    ''' <summary>
    ''' Computes the azimuth and elevation, seen from a station at
    ''' <paramref name="stationLatitude"/>° North and <paramref name="stationLongitude"/>°
    ''' East, of a satellite above the point <paramref name="subLatitude"/>°,
    ''' <paramref name="subLongitude"/>° at <paramref name="satelliteAltitudeKm"/> km.
    ''' </summary>
    ''' <remarks>Azimuth is in degrees clockwise from true North. Elevation is in degrees above the horizon.</remarks>
    Friend Shared Sub LookAngles(stationLatitude As Double, stationLongitude As Double,
                                 subLatitude As Double, subLongitude As Double, satelliteAltitudeKm As Double,
                                 ByRef azimuthDegrees As Double, ByRef elevationDegrees As Double)
        ' The position of the station, on the WGS-84 reference ellipsoid.
        Dim stationXKm, stationYKm, stationZKm As Double
        ' The station is placed on the ellipsoid surface, at altitude zero.
        GeodeticToEarthFixed(stationLatitude, stationLongitude, 0.0, stationXKm, stationYKm, stationZKm)

        ' The position of the satellite, at its altitude above the sub-satellite point.
        Dim subSatelliteXKm, subSatelliteYKm, subSatelliteZKm As Double
        ' The satellite is lifted by its altitude along the ellipsoid normal at the sub-satellite
        ' point, which undoes what TemeToGeodetic did.
        GeodeticToEarthFixed(subLatitude, subLongitude, satelliteAltitudeKm, subSatelliteXKm, subSatelliteYKm, subSatelliteZKm)

        ' The vector from the station to the satellite, in the Earth-fixed frame.
        Dim relativeXKm As Double = subSatelliteXKm - stationXKm
        Dim relativeYKm As Double = subSatelliteYKm - stationYKm
        Dim relativeZKm As Double = subSatelliteZKm - stationZKm

        ' Rotate that vector into the station's east, north and up directions.
        Dim stationLatitudeRadians As Double = stationLatitude * Math.PI / 180
        Dim stationLongitudeRadians As Double = stationLongitude * Math.PI / 180
        ' These three rows are the rotation from Earth-fixed axes to local east, north and up,
        ' built from geodetic latitude, so up follows the ellipsoid normal at the station rather
        ' than the line to the Earth's centre.
        Dim eastwardKm As Double = -Math.Sin(stationLongitudeRadians) * relativeXKm + Math.Cos(stationLongitudeRadians) * relativeYKm
        Dim northwardKm As Double = -Math.Sin(stationLatitudeRadians) * Math.Cos(stationLongitudeRadians) * relativeXKm -
                               Math.Sin(stationLatitudeRadians) * Math.Sin(stationLongitudeRadians) * relativeYKm +
                               Math.Cos(stationLatitudeRadians) * relativeZKm
        Dim upwardKm As Double = Math.Cos(stationLatitudeRadians) * Math.Cos(stationLongitudeRadians) * relativeXKm +
                            Math.Cos(stationLatitudeRadians) * Math.Sin(stationLongitudeRadians) * relativeYKm +
                            Math.Sin(stationLatitudeRadians) * relativeZKm

        ' Atan2(east, north) measures from north toward east and returns −180..180; adding 360 and
        ' taking Mod 360 maps it into [0, 360). A satellite due west (east −1, north 0) gives −90,
        ' then 270.
        azimuthDegrees = (Math.Atan2(eastwardKm, northwardKm) * 180 / Math.PI + 360) Mod 360
        ' Elevation compares the up part with the horizontal distance, so it lies between −90 and
        ' 90 and is negative when the satellite is below the station's horizon.
        elevationDegrees = Math.Atan2(upwardKm, Math.Sqrt(eastwardKm * eastwardKm + northwardKm * northwardKm)) * 180 / Math.PI
    End Sub

    ''' <summary>
    ''' Gives the Earth-fixed co-ordinates, in km, of the point at
    ''' <paramref name="latitudeDegrees"/>°, <paramref name="longitudeDegrees"/>° (East
    ''' positive) and <paramref name="altitudeKm"/> km above the WGS-84 reference
    ''' ellipsoid: the origin is at the Earth's centre, and the axis of rotation
    ''' points in the +z direction.
    ''' </summary>
    Private Shared Sub GeodeticToEarthFixed(latitudeDegrees As Double, longitudeDegrees As Double, altitudeKm As Double,
                                            ByRef x As Double, ByRef y As Double, ByRef z As Double)
        Dim latitudeRadians As Double = latitudeDegrees * Math.PI / 180
        Dim longitudeRadians As Double = longitudeDegrees * Math.PI / 180
        ' The square of the first eccentricity, e² = 2f − f², about 0.00669438 for WGS-84.
        Dim eccentricitySquared As Double = 2 * Flattening - Flattening * Flattening
        ' The prime-vertical radius of curvature N; it equals the equatorial radius at the equator
        ' and grows toward the poles.
        Dim radiusOfCurvatureKm As Double = EquatorialRadiusKm / Math.Sqrt(1 - eccentricitySquared * Math.Pow(Math.Sin(latitudeRadians), 2))

        ' Worked case: latitude 0, longitude 0 and altitude 0 give x = 6378.137, y = 0, z = 0.
        x = (radiusOfCurvatureKm + altitudeKm) * Math.Cos(latitudeRadians) * Math.Cos(longitudeRadians)
        y = (radiusOfCurvatureKm + altitudeKm) * Math.Cos(latitudeRadians) * Math.Sin(longitudeRadians)
        ' z uses N(1 − e²) rather than N because the ellipsoid is flattened toward the poles.
        z = (radiusOfCurvatureKm * (1 - eccentricitySquared) + altitudeKm) * Math.Sin(latitudeRadians)
    End Sub

    ''' <summary>
    ''' Converts the TEME position (<paramref name="x"/>, <paramref name="y"/>,
    ''' <paramref name="z"/>, in km) of a body at <paramref name="utc"/> into the
    ''' Earth-fixed frame — a rotation through the Greenwich Mean Sidereal Time about
    ''' the z axis — and thence to the point on the WGS-84 reference ellipsoid
    ''' directly below the body, together with its altitude above that ellipsoid in km.
    ''' </summary>
    Friend Shared Sub TemeToGeodetic(x As Double, y As Double, z As Double, utc As DateTime,
                                     ByRef latitudeDegrees As Double, ByRef longitudeDegrees As Double, ByRef altitudeKm As Double)
        ' The sidereal angle is the Earth's rotation at this instant, found from the UTC time
        ' through its Julian date.
        Dim siderealTimeRadians As Double = GreenwichSiderealTime(JulianDate(utc))
        Dim cosine As Double = Math.Cos(siderealTimeRadians)
        Dim sine As Double = Math.Sin(siderealTimeRadians)

        ' The position of the body in the Earth-fixed frame; the z-component is the same in both frames.
        Dim equatorialXKm As Double = x * cosine + y * sine
        ' Rotating by minus the sidereal angle gives axes that turn with the Earth; when the angle
        ' is zero the two frames coincide.
        Dim equatorialYKm As Double = -x * sine + y * cosine

        Dim eccentricitySquared As Double = 2 * Flattening - Flattening * Flattening
        ' The distance from the rotation axis, which does not depend on longitude.
        Dim radialDistanceKm As Double = Math.Sqrt(equatorialXKm * equatorialXKm + equatorialYKm * equatorialYKm)

        ' The starting guess is exact for a point lying on the ellipsoid surface. For a point on
        ' the equator at 7000 km it is 0, which gives an altitude of 7000 − 6378.137 = 621.863 km
        ' and a correction of 0, so the loop stops after one pass.
        Dim geodeticLatitudeRadians As Double = Math.Atan2(z, radialDistanceKm * (1 - eccentricitySquared))
        Dim altitude As Double = 0

        ' If the latitude does not settle within MaximumIterations passes, the loop simply ends
        ' and the last values are returned, with no error.
        Dim iteration As Integer = 1
        Do
            Dim sinOfLatitude As Double = Math.Sin(geodeticLatitudeRadians)
            Dim radiusOfCurvatureKm As Double = EquatorialRadiusKm / Math.Sqrt(1 - eccentricitySquared * sinOfLatitude * sinOfLatitude)

            ' The altitude along the normal is computed from this pass's latitude, before that
            ' latitude is refined below.
            altitude = radialDistanceKm / Math.Cos(geodeticLatitudeRadians) - radiusOfCurvatureKm

            ' The refined latitude comes from tan φ = (z + e²N sin φ) / p, using N and sin φ from
            ' the current guess.
            Dim correction As Double = Math.Atan2(z + eccentricitySquared * radiusOfCurvatureKm * sinOfLatitude, radialDistanceKm)
            ' 1e-10 rad is well under a millimetre on the ground.
            Dim converged As Boolean = Math.Abs(correction - geodeticLatitudeRadians) < 0.0000000001

            geodeticLatitudeRadians = correction

            ' The refined latitude is stored before leaving, so the returned latitude is one step
            ' newer than the returned altitude.
            If converged Then Exit Do

            iteration += 1
        Loop While iteration <= MaximumIterations

        latitudeDegrees = geodeticLatitudeRadians * 180 / Math.PI
        ' Atan2 gives longitude in (−180, 180], east positive, taken from the rotated Earth-fixed
        ' components.
        longitudeDegrees = Math.Atan2(equatorialYKm, equatorialXKm) * 180 / Math.PI
        altitudeKm = altitude
    End Sub

End Class
