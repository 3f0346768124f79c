Option Strict On
Option Explicit On
Option Infer Off

Imports GMap.NET

''' <summary>
''' Propaga la posizione di un satellite su nuove epoche via SGP4 a partire dal
''' TLE caricato e lo proietta sulla superficie WGS84 per ottenere la traccia
''' a terra (sotto-punto) attorno all'istante corrente.
''' Il propagatore interno (<see cref="Sgp4Propagator"/>) viene creato una
''' volta sola nel costruttore e riutilizzato a ogni chiamata di
''' <see cref="TryGetPosition"/>.
''' </summary>
Public NotInheritable Class SatelliteOrbit

    Private Const MinutesPerSecond As Double = 1.0 / 60.0
    Private Const SecondsPerHour As Double = 3600.0
    Private Const DefaultTrackStepSeconds As Integer = 30
    Private Const AntimeridianDegrees As Double = 180.0
    Private Const FullTurnDegrees As Double = 360.0

    Private ReadOnly _propagator As Sgp4Propagator

    Public ReadOnly Property Elements As TleElements
        Get
            Return _propagator.Elements
        End Get
    End Property

    Public Sub New(elements As TleElements)
        _propagator = New Sgp4Propagator(elements)
    End Sub

    ''' <summary>
    ''' Calcola il sotto-punto del satellite all'istante UTC indicato.
    ''' Restituisce False se la propagazione fallisce o se le coordinate
    ''' geodetiche risultano non valide.
    ''' </summary>
    Public Function TryGetPosition(utc As Date, ByRef point As SatellitePoint) As Boolean
        point = Nothing

        Dim state As Sgp4State = Nothing
        Dim err As String = Nothing
        ' TotalMinutes is signed, so instants before the TLE epoch give a negative offset. The
        ' offset is measured from the same elements the propagator was built from.
        Dim minutesSinceEpoch As Double = (utc - _propagator.Elements.EpochUtc).TotalMinutes
        If Not _propagator.TryPropagate(minutesSinceEpoch, state, err) Then
            Return False
        End If

        Dim lat As Double, lon As Double, alt As Double
        ' The same utc instant drives both the propagation and the frame conversion, so the
        ' position and the Earth's orientation refer to one moment.
        SatelliteGeodesy.TemeToGeodetic(state.X, state.Y, state.Z, utc, lat, lon, alt)
        ' A NaN in any coordinate rejects the sample, and point stays Nothing.
        If Double.IsNaN(lat) OrElse Double.IsNaN(lon) OrElse Double.IsNaN(alt) Then
            Return False
        End If

        ' Speed is multiplied by 3600 to give km/h, so it is taken as a per-second value; for
        ' example, 7.66 gives 27,576 km/h.
        point = New SatellitePoint() With {.Latitude = lat, .Longitude = lon, .AltitudeKm = alt, .SpeedKmh = state.Speed * SecondsPerHour}
        Return True
    End Function

    ''' <summary>Costruisce la traccia a terra prima e dopo l'istante indicato.</summary>
    Public Function BuildGroundTrack(centerUtc As Date, minutesBehind As Integer, minutesAhead As Integer,
                                     Optional stepSeconds As Integer = DefaultTrackStepSeconds) As SatelliteGroundTrack
        Dim track As New SatelliteGroundTrack()

        ' Passo minimo di 5 secondi
        Dim stepSec As Integer = Math.Max(5, stepSeconds)

        If minutesBehind > 0 Then
            ' Both windows include offset 0, so the centre sample appears in both the Behind and
            ' Ahead lists.
            track.Behind.AddRange(BuildPieces(centerUtc, -minutesBehind * 60, 0, stepSec))
        End If
        If minutesAhead > 0 Then
            track.Ahead.AddRange(BuildPieces(centerUtc, 0, minutesAhead * 60, stepSec))
        End If

        Return track
    End Function

    Private Function BuildPieces(centerUtc As Date, fromSeconds As Integer, toSeconds As Integer, stepSeconds As Integer) As List(Of List(Of PointLatLng))
        Dim pieces As New List(Of List(Of PointLatLng))()
        Dim current As New List(Of PointLatLng)()
        Dim haveCurrent As Boolean = False
        Dim prevLat As Double = 0, prevLon As Double = 0

        ' The end value is reached only when the range is a multiple of the step; for example,
        ' -2700 to 0 with step 7 stops at -3 and skips the centre.
        For seconds As Integer = fromSeconds To toSeconds Step stepSeconds
            Dim p As SatellitePoint = Nothing
            ' A failed sample is skipped without starting a new piece, so the neighbouring good
            ' samples are joined directly.
            If Not TryGetPosition(centerUtc.AddSeconds(seconds), p) Then
                Continue For
            End If

            ' A jump of more than 180° between consecutive samples is read as a wrap, not real
            ' motion.
            If haveCurrent AndAlso Math.Abs(p.Longitude - prevLon) > AntimeridianDegrees Then
                ' Salto di ±360° in longitudine: attraversamento dell'antimeridiano.
                ' Si interpola la latitudine sulla linea dei 180°, si chiude il tratto
                ' corrente e se ne apre uno nuovo sul lato opposto.
                Dim goingEast As Boolean = (prevLon > p.Longitude)
                Dim lonAdjusted As Double = If(goingEast, p.Longitude + FullTurnDegrees, p.Longitude - FullTurnDegrees)
                Dim boundaryLon As Double = If(goingEast, AntimeridianDegrees, -AntimeridianDegrees)
                ' For example, prevLon 179 and p.Longitude -179 gives goingEast True, lonAdjusted
                ' 181, boundaryLon 180 and alpha 0.5. The crossing latitude is then midway between
                ' the two samples.
                Dim alpha As Double = (boundaryLon - prevLon) / (lonAdjusted - prevLon)
                Dim boundaryLat As Double = prevLat + alpha * (p.Latitude - prevLat)

                current.Add(New PointLatLng(boundaryLat, boundaryLon))
                ' A piece is kept only if it holds at least two points, so a lone point never
                ' becomes a polyline.
                If current.Count >= 2 Then pieces.Add(current)

                current = New List(Of PointLatLng)()
                ' The new piece starts at the opposite edge (-180 or 180) with the same latitude,
                ' so the two halves meet on a flat map.
                current.Add(New PointLatLng(boundaryLat, -boundaryLon))
            End If

            current.Add(New PointLatLng(p.Latitude, p.Longitude))
            prevLat = p.Latitude
            prevLon = p.Longitude
            haveCurrent = True
        Next

        ' The last open piece is added under the same two-point rule. If every sample fails, an
        ' empty list is returned.
        If current.Count >= 2 Then pieces.Add(current)
        Return pieces
    End Function

End Class
