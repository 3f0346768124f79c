''' <summary>
''' Where a satellite is, relative to the centre of the Earth, and how fast it is moving.
''' </summary>
''' <remarks>
''' Position is in km, velocity in km/s, both in the TEME ("True equator, mean
''' equinox") coordinate system in which the elements were given.
''' </remarks>
Public Structure Sgp4State

    ''' <summary>The satellite's position, in km.</summary>
    Public X, Y, Z As Double

    ''' <summary>The satellite's velocity, in km/s.</summary>
    Public VX, VY, VZ As Double

    ''' <summary>How fast the satellite is moving, in km per second.</summary>
    Public ReadOnly Property Speed() As Double
        Get
            ' Propagates near-Earth element sets with the SGP4 model and reports TEME position and
            ' velocity as an Sgp4State. The constructor reads a TleElements object once, converts
            ' angles to radians, recovers the mean motion and works out every coefficient that
            ' depends only on the elements, storing them in read-only fields. TryPropagate uses
            ' those coefficients for any offset in minutes: secular gravity and drag, long-period
            ' terms, Kepler's equation, short-period terms and then the vectors. Speed is the
            ' length of the velocity vector in km/s. A propagator does not change after
            ' construction, so one instance can be asked about many times.
            Return Math.Sqrt(VX * VX + VY * VY + VZ * VZ)
        End Get
    End Property

End Structure

''' <summary>
''' The SGP4 orbit model for near-Earth satellites, as described in Spacetrack
''' Report No. 3, without the deep-space terms. It propagates the element set
''' held in a <see cref="TleElements"/> object.
''' </summary>
''' <remarks>It calculates the position and velocity vectors in kilometres and kilometres per second.</remarks>
Public NotInheritable Class Sgp4Propagator

    ' WGS-72 gravitational constants.
    ''' <summary>The Earth's equatorial radius, in km.</summary>
    Private Const EarthRadiusKm As Double = 6378.135

    ''' <summary>The Earth's gravitational parameter, in km³ s⁻².</summary>
    Private Const Mu As Double = 398600.8

    ''' <summary>The second zonal harmonic of the Earth's gravitational potential.</summary>
    Private Const J2 As Double = 0.001082616

    ''' <summary>The third zonal harmonic of the Earth's gravitational potential.</summary>
    Private Const J3 As Double = -0.00000253881

    ''' <summary>The fourth zonal harmonic of the Earth's gravitational potential.</summary>
    Private Const J4 As Double = -0.00000165597

    Private Const TwoPi As Double = 2 * Math.PI
    Private Const TwoThirds As Double = 2 / 3
    ''' <summary>
    ''' The tolerance on the Newton step when Kepler's equation is solved.
    ''' </summary>
    Private Const NearlyZero As Double = 0.000000000001

    ''' <summary>
    ''' Guards the division by 1 + cos(inclination) for orbits near 180° inclination.
    ''' </summary>
    Private Const ProximityLimit As Double = 0.0000000000015

    ''' <summary>The square root of the gravitational parameter, in earth radii and minutes.</summary>
    Private Shared ReadOnly Xke As Double = 60 / Math.Sqrt(EarthRadiusKm * EarthRadiusKm * EarthRadiusKm / Mu)

    ''' <summary>The unit of velocity, in km per second.</summary>
    Private Shared ReadOnly VkmPerSec As Double = EarthRadiusKm * Xke / 60

    ''' <summary>
    ''' Used by cc3, _xlcof and _aycof, the odd-harmonic terms.
    ''' </summary>
    Private Shared ReadOnly J3OverJ2 As Double = J3 / J2

    ' The coefficients that depend only upon the element set, and are computed once.
    Private ReadOnly _bstar, _ecco, _argpo, _inclo, _mo, _no, _nodeo As Double
    Private ReadOnly _isSimple As Boolean
    Private ReadOnly _aycof, _con41, _cc1, _cc4, _cc5, _d2, _d3, _d4, _delmo,
        _eta, _argpdot, _omgcof, _sinmao, _t2cof, _t3cof, _t4cof, _t5cof,
        _x1mth2, _x7thm1, _mdot, _nodedot, _xlcof, _xmcof, _nodecf As Double

    ''' <summary>The elements this propagator works from.</summary>
    Private _Elements As TleElements
    ''' <summary>
    ''' Returns the same TleElements object that was given to the constructor.
    ''' </summary>
    Public ReadOnly Property Elements() As TleElements
        Get
            Return _Elements
        End Get
    End Property

    ''' <summary>Makes a propagator for the given near-Earth elements.</summary>
    Public Sub New(elements As TleElements)
        ' Null elements, or elements with a period of 225 minutes or more, are refused here, so
        ' every instance holds a near-Earth orbit.
        If elements Is Nothing Then Throw New ArgumentNullException("elements")
        If Not elements.IsNearEarth Then Throw New ArgumentException("The orbit of " + elements.Name + " is too slow for the near-Earth SGP4 model.", "elements")

        _Elements = elements

        ' The elements are stored in degrees, and the model works in radians.
        Dim radians As Double = Math.PI / 180
        _bstar = elements.BStar
        _ecco = elements.Eccentricity
        _argpo = elements.ArgumentOfPerigeeDegrees * radians
        _inclo = elements.InclinationDegrees * radians
        _mo = elements.MeanAnomalyDegrees * radians
        _nodeo = elements.RightAscensionDegrees * radians

        ' Convert the mean motion to radians per minute.
        Dim motion As Double = elements.MeanMotionRevolutionsPerDay * TwoPi / 1440

        ' Recover the original mean motion and semimajor axis from the input elements.
        Dim eccentricitySquared As Double = _ecco * _ecco
        ' Distances from here on are in earth radii and times in minutes, the units that Xke is
        ' expressed in.
        Dim beta02 As Double = 1 - eccentricitySquared
        Dim beta0 As Double = Math.Sqrt(beta02)
        Dim cosinr0 As Double = Math.Cos(_inclo)
        Dim cosinr02 As Double = cosinr0 * cosinr0
        ' A first semi-major axis from Kepler's third law, a = (ke / n)^(2/3), with the J2
        ' correction del1 then applied in two steps to reach the recovered mean motion.
        Dim rdotl As Double = Math.Pow(Xke / motion, TwoThirds)
        Dim temp1 As Double = 0.75 * J2 * (3 * cosinr02 - 1) / (beta0 * beta02)
        Dim del1 As Double = temp1 / (rdotl * rdotl)
        Dim value As Double = rdotl * (1 - del1 * del1 - del1 * (1 / 3 + 134 * del1 * del1 / 81))
        del1 = temp1 / (value * value)

        ' _no is the recovered mean motion, slightly different from the published one; every later
        ' rate is built on it.
        _no = motion / (1 + del1)

        ' Determine the constant coefficients of the orbit from the orbital elements.
        Dim ao As Double = Math.Pow(Xke / _no, TwoThirds)
        Dim sinio As Double = Math.Sin(_inclo)
        Dim eccentricSmaj As Double = ao * beta02
        Dim temp2 As Double = 1 - 5 * cosinr02
        ' Simplifies to 3cos²i − 1, since −(1 − 5cos²i) − 2cos²i = 3cos²i − 1.
        _con41 = -temp2 - cosinr02 - cosinr02
        Dim rp02 As Double = eccentricSmaj * eccentricSmaj
        ' The perigee distance from the Earth's centre, in earth radii; 1 means the surface.
        Dim perigee As Double = ao * (1 - _ecco)
        ' True when the perigee is less than 220 km above the surface; such orbits skip the
        ' higher-order drag terms in both the constructor and TryPropagate.
        _isSimple = perigee < (220 / EarthRadiusKm) + 1

        ' For perigees below 156 km, s and (q0 - s)^4 are adjusted; below 98 km, s is 20 km.
        Dim sOfStoD As Double = 1.0122292801892716
        ' The two defaults are the same expressions used below, worked out for s at 78 km: 1 +
        ' 78/6378.135 and 42/6378.135, raised to the fourth power.
        Dim qoMinusSToD4 As Double = Math.Pow(0.006584997024992416, 4)
        Dim altitude As Double = (perigee - 1) * EarthRadiusKm
        ' Worked case: a perigee 130 km up gives s = 52 km and (120 − 52) = 68 km; one 90 km up
        ' gives s = 20 km and 100 km.
        If altitude < 156 Then
            sOfStoD = altitude - 78
            If altitude < 98 Then
                sOfStoD = 20
            End If
            qoMinusSToD4 = Math.Pow((120 - sOfStoD) / EarthRadiusKm, 4)
            sOfStoD = (sOfStoD / EarthRadiusKm) + 1
        End If

        Dim rpInv1 As Double = 1 / rp02
        ' tsi is 1/(a0 − s); eta grows with both eccentricity and the semi-major axis relative to
        ' s.
        Dim tsi As Double = 1 / (ao - sOfStoD)
        _eta = ao * _ecco * tsi
        Dim etaSq As Double = _eta * _eta
        Dim eeta As Double = _ecco * _eta
        ' Abs keeps psisq positive, so the 3.5 power below is defined even if eta reaches 1.
        Dim psisq As Double = Math.Abs(1 - etaSq)
        Dim coef As Double = qoMinusSToD4 * Math.Pow(tsi, 4)
        Dim coef1 As Double = coef / Math.Pow(psisq, 3.5)
        Dim c2 As Double = coef1 * _no * (ao * (1 + 1.5 * etaSq + eeta * (4 + etaSq)) +
                                     0.375 * J2 * tsi / psisq * _con41 * (8 + 3 * etaSq * (8 + etaSq)))
        ' C1, the main drag coefficient, is B* times C2; with B* zero every drag term below is
        ' zero.
        _cc1 = _bstar * c2
        Dim cc3 As Double = 0
        ' cc3 divides by eccentricity, so near-circular orbits (e ≤ 0.0001) keep it at zero, which
        ' also makes _omgcof zero.
        If _ecco > 0.0001 Then
            cc3 = -2 * coef * tsi * J3OverJ2 * _no * sinio / _ecco
        End If
        ' 1 − cos²i, that is sin²i.
        _x1mth2 = 1 - cosinr02

        ' _cc4 is later multiplied by B* again in TryPropagate, where it reduces the eccentricity
        ' with time.
        _cc4 = 2 * _no * coef1 * ao * beta02 *
            (_eta * (2 + 0.5 * etaSq) +
             _ecco * (0.5 + 2 * etaSq) -
             J2 * tsi / (ao * psisq) *
             (-3 * _con41 * (1 - 2 * eeta + etaSq * (1.5 - 0.5 * eeta)) +
              0.75 * _x1mth2 *
              (2 * etaSq - eeta * (1 + etaSq)) *
              Math.Cos(2 * _argpo)))
        _cc5 = 2 * coef1 * ao * beta02 * (1 + 2.75 * (etaSq + eeta) + eeta * etaSq)
        Dim cosio4 As Double = cosinr02 * cosinr02
        ' The three secular rates (mean anomaly, argument of perigee, node) are in radians per
        ' minute and grow linearly with time in TryPropagate.
        Dim secularTemp1 As Double = 1.5 * J2 * rpInv1 * _no
        Dim secularTemp2 As Double = 0.5 * secularTemp1 * J2 * rpInv1
        Dim secularTemp3 As Double = 7.762359375E-07 * rpInv1 * rpInv1 * _no
        _mdot = _no + 0.5 * secularTemp1 * beta0 * _con41 +
            0.0625 * secularTemp2 * beta0 * (13 - 78 * cosinr02 + 137 * cosio4)
        _argpdot = -0.5 * secularTemp1 * temp2 +
               0.0625 * secularTemp2 * (7 - 114 * cosinr02 + 395 * cosio4) +
               secularTemp3 * (3 - 36 * cosinr02 + 49 * cosio4)
        Dim xhdot1 As Double = -secularTemp1 * cosinr0
        _nodedot = xhdot1 + (0.5 * secularTemp2 * (4 - 19 * cosinr02) +
                        2 * secularTemp3 * (3 - 7 * cosinr02)) * cosinr0
        _omgcof = _bstar * cc3 * Math.Cos(_argpo)
        _xmcof = 0
        ' _xmcof divides by eeta, which is zero for circular orbits, so it stays zero unless e >
        ' 0.0001.
        If _ecco > 0.0001 Then
            _xmcof = -TwoThirds * coef * _bstar / eeta
        End If
        _nodecf = 3.5 * beta02 * xhdot1 * _cc1
        _t2cof = 1.5 * _cc1
        ' 1 + cos i is zero at exactly 180° inclination, so a fixed small divisor is used once the
        ' sum comes within ProximityLimit of zero.
        If Math.Abs(cosinr0 + 1) > ProximityLimit Then
            _xlcof = -0.25 * J3OverJ2 * sinio * (3 + 5 * cosinr0) / (1 + cosinr0)
        Else
            _xlcof = -0.25 * J3OverJ2 * sinio * (3 + 5 * cosinr0) / ProximityLimit
        End If
        _aycof = -0.5 * J3OverJ2 * sinio
        ' _delmo is (1 + eta·cos M0)³ at the epoch, so the term delm in TryPropagate is zero at
        ' time zero.
        Dim delmotemp As Double = 1 + _eta * Math.Cos(_mo)
        _delmo = delmotemp * delmotemp * delmotemp
        _sinmao = Math.Sin(_mo)
        _x7thm1 = 7 * cosinr02 - 1

        ' Higher-order drag terms, left out for perigees below 220 km.
        If Not _isSimple Then
            Dim c1sq As Double = _cc1 * _cc1
            _d2 = 4 * ao * tsi * c1sq
            Dim temp3 As Double = _d2 * tsi * _cc1 / 3
            _d3 = (17 * ao + sOfStoD) * temp3
            _d4 = 0.5 * temp3 * ao * tsi * (221 * ao + 31 * sOfStoD) * _cc1
            _t3cof = _d2 + 2 * c1sq
            _t4cof = 0.25 * (3 * _d3 + _cc1 * (12 * _d2 + 10 * c1sq))
            _t5cof = 0.2 * (3 * _d4 + 12 * _cc1 * _d3 + 6 * _d2 * _d2 + 15 * c1sq * (2 * _d2 + c1sq))
        End If
    End Sub

    ''' <summary>
    ''' Moves the satellite to its TEME position and velocity at the given number
    ''' of minutes before, or after, the epoch of the element set, giving the
    ''' outcome in <paramref name="state"/>. Returns False, saying why in
    ''' <paramref name="problem"/>, when the satellite has decayed or the elements
    ''' are too old to give an answer.
    ''' </summary>
    Public Function TryPropagate(minutesSinceEpoch As Double, ByRef state As Sgp4State,
                                 ByRef problem As String) As Boolean
        ' The outputs are reset first, so every False return leaves state at its default and
        ' problem set.
        state = Nothing
        problem = Nothing

        ' Update for secular gravity and atmospheric drag.
        Dim xmdf As Double = _mo + _mdot * minutesSinceEpoch
        ' Mean anomaly, perigee and node first move linearly with time; the node also gets a drag
        ' term in t².
        Dim argpdf As Double = _argpo + _argpdot * minutesSinceEpoch
        Dim nodedf As Double = _nodeo + _nodedot * minutesSinceEpoch
        Dim argpm As Double = argpdf
        Dim mm As Double = xmdf
        Dim t2 As Double = minutesSinceEpoch * minutesSinceEpoch
        Dim nodem As Double = nodedf + _nodecf * t2
        ' tempa1 squared later scales the semi-major axis, so it shrinks as drag acts over time,
        ' including for negative times.
        Dim tempa1 As Double = 1 - _cc1 * minutesSinceEpoch
        Dim tempe1 As Double = _bstar * _cc4 * minutesSinceEpoch
        Dim templ1 As Double = _t2cof * t2

        If Not _isSimple Then
            Dim delomg As Double = _omgcof * minutesSinceEpoch
            Dim delmtemp As Double = 1 + _eta * Math.Cos(xmdf)
            ' The change in (1 + eta·cos M)³ since the epoch, scaled by _xmcof.
            Dim delm As Double = _xmcof * (delmtemp * delmtemp * delmtemp - _delmo)
            Dim temp As Double = delomg + delm
            mm = xmdf + temp
            argpm = argpdf - temp
            Dim t3 As Double = t2 * minutesSinceEpoch
            Dim t4 As Double = t3 * minutesSinceEpoch
            tempa1 = tempa1 - _d2 * t2 - _d3 * t3 - _d4 * t4
            tempe1 += _bstar * _cc5 * (Math.Sin(mm) - _sinmao)
            templ1 = templ1 + _t3cof * t3 + t4 * (_t4cof + minutesSinceEpoch * _t5cof)
        End If

        Dim no1 As Double = _no
        Dim ecco1 As Double = _ecco
        Dim inclo1 As Double = _inclo

        ' _no is positive for any elements that TryParse accepts.
        If no1 <= 0 Then
            problem = "the mean motion is not positive"
            Return False
        End If

        ' The semi-major axis under drag is a0·tempa1², and the mean motion follows from it by
        ' Kepler's third law.
        Dim tempa As Double = Math.Pow(Xke / no1, TwoThirds) * tempa1 * tempa1
        no1 = Xke / Math.Pow(tempa, 1.5)
        ecco1 -= tempe1

        ' Drag can push the eccentricity past 1 or below zero far from the epoch; small negative
        ' values down to −0.001 are kept and raised to 1e-6 below.
        If ecco1 >= 1 OrElse ecco1 < -0.001 Then
            problem = "the eccentricity went out of range (the elements are too old)"
            Return False
        End If

        If ecco1 < 0.000001 Then
            ecco1 = 0.000001
        End If

        mm += _no * templ1
        ' The mean longitude M + ω + Ω is formed before each angle is reduced, and M is recovered
        ' from it.
        Dim xlm As Double = mm + argpm + nodem
        ' IEEERemainder brings an angle into [−π, π] rather than [0, 2π).
        nodem = Math.IEEERemainder(nodem, TwoPi)
        argpm = Math.IEEERemainder(argpm, TwoPi)
        mm = Math.IEEERemainder(Math.IEEERemainder(xlm, TwoPi) - argpm - nodem, TwoPi)

        Dim sinim1 As Double = Math.Sin(inclo1)
        Dim cosim As Double = Math.Cos(inclo1)

        ' Long-period periodics.
        Dim ep As Double = ecco1
        Dim argpp As Double = argpm
        Dim nodep As Double = nodem
        Dim mp As Double = mm
        Dim sinip As Double = sinim1
        Dim cosip As Double = cosim
        ' axnl and aynl are the eccentricity resolved along and across the line of apsides, which
        ' keeps the solution stable for nearly circular orbits.
        Dim axnl As Double = ep * Math.Cos(argpp)
        ' 1/(a(1 − e²)) scales the long-period odd-harmonic terms in aynl and u.
        Dim temp3 As Double = 1 / (tempa * (1 - ep * ep))
        Dim aynl As Double = ep * Math.Sin(argpp) + temp3 * _aycof
        Dim u As Double = Math.IEEERemainder(mp + argpp + nodep + temp3 * _xlcof * axnl - nodep, TwoPi)
        Dim eo1 As Double = u
        ' tem5 starts above the tolerance so the loop runs at least once.
        Dim tem5 As Double = 9999.9
        Dim sineo1 As Double = 0
        Dim coseo1 As Double = 0
        Dim ktr As Integer = 1

        ' Solve Kepler's equation.
        Do While (Math.Abs(tem5) >= NearlyZero AndAlso ktr <= 10)
            sineo1 = Math.Sin(eo1)
            coseo1 = Math.Cos(eo1)
            tem5 = 1 - coseo1 * axnl - sineo1 * aynl
            tem5 = (u - aynl * coseo1 + axnl * sineo1 - eo1) / tem5

            ' Each step is capped at ±0.95 rad, so one large correction cannot throw the solution
            ' onto another branch.
            If Math.Abs(tem5) >= 0.95 Then
                tem5 = If(tem5 > 0, 0.95, -0.95)
            End If
            eo1 += tem5
            ktr += 1
        Loop

        ' Short-period preliminary quantities.
        Dim ecose As Double = axnl * coseo1 + aynl * sineo1
        Dim esine As Double = axnl * sineo1 - aynl * coseo1
        Dim el2 As Double = axnl * axnl + aynl * aynl
        Dim pl As Double = tempa * (1 - el2)
        ' pl is the semi-latus rectum; a negative value makes the square roots below undefined.
        If pl < 0 Then
            problem = "the semi-latus rectum went negative (the elements are too old)"
            Return False
        End If

        ' r is the radius in earth radii, and rdot and rfdot are the radial and transverse
        ' velocity before short-period terms.
        Dim r As Double = tempa * (1 - ecose)
        Dim rdot As Double = Math.Sqrt(tempa) * esine / r
        Dim rfdot As Double = Math.Sqrt(pl) / r
        Dim betal As Double = Math.Sqrt(1 - el2)
        Dim temp4 As Double = esine / (1 + betal)
        Dim sinu As Double = tempa / r * (sineo1 - aynl - axnl * temp4)
        Dim cosu As Double = tempa / r * (coseo1 - axnl + aynl * temp4)
        Dim su As Double = Math.Atan2(sinu, cosu)
        ' sin 2u and cos 2u come from the double-angle identities, without further trigonometric
        ' calls.
        Dim sin2u As Double = (cosu + cosu) * sinu
        Dim cos2u As Double = 1 - 2 * sinu * sinu
        temp4 = 1 / pl

        ' Short-period periodics.
        Dim temp5 As Double = 0.5 * J2 * temp4
        Dim temp6 As Double = temp5 * temp4

        ' Short-period J2 corrections to radius, argument of latitude, node, inclination and both
        ' velocity components.
        Dim mrt As Double = r * (1 - 1.5 * temp6 * betal * _con41) +
                        0.5 * temp5 * _x1mth2 * cos2u
        su = su - 0.25 * temp6 * _x7thm1 * sin2u
        Dim xnode As Double = nodep + 1.5 * temp6 * cosip * sin2u
        Dim xinc As Double = inclo1 + 1.5 * temp6 * cosip * sinip * cos2u
        Dim mvt As Double = rdot - no1 * temp5 * _x1mth2 * sin2u / Xke
        Dim rvdot As Double = rfdot + no1 * temp5 * (_x1mth2 * cos2u + 1.5 * _con41) / Xke

        ' Orientation vectors.
        Dim sinsu As Double = Math.Sin(su)
        Dim cossu As Double = Math.Cos(su)
        Dim snod As Double = Math.Sin(xnode)
        Dim cnod As Double = Math.Cos(xnode)
        Dim sini As Double = Math.Sin(xinc)
        Dim cosi As Double = Math.Cos(xinc)
        ' U is the unit vector to the satellite and V the unit vector along the track, both built
        ' from node, inclination and argument of latitude.
        Dim xmx As Double = -snod * cosi
        Dim xmy As Double = cnod * cosi
        Dim ux As Double = xmx * sinsu + cnod * cossu
        Dim uy As Double = xmy * sinsu + snod * cossu
        Dim uz As Double = sini * sinsu
        Dim vx As Double = xmx * cossu - cnod * sinsu
        Dim vy As Double = xmy * cossu - snod * sinsu
        Dim vz As Double = sini * cossu

        ' Position and velocity.
        If mrt < 1 Then
            problem = "the satellite has decayed"
            Return False
        End If

        ' Positions are scaled from earth radii into km, and velocities by VkmPerSec into km/s.
        Dim mr As Double = mrt * EarthRadiusKm
        state = New Sgp4State With {
            .X = mr * ux,
            .Y = mr * uy,
            .Z = mr * uz,
            .VX = (mvt * ux + rvdot * vx) * VkmPerSec,
            .VY = (mvt * uy + rvdot * vy) * VkmPerSec,
            .VZ = (mvt * uz + rvdot * vz) * VkmPerSec
        }

        Return True
    End Function

End Class
