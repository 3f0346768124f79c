Imports System.Math

''' <summary>
''' One aircraft as reported by a tracking source. Position is in decimal degrees,
''' altitude in feet, ground speed in knots and vertical rate in feet per minute.
''' </summary>
Public NotInheritable Class AdsbAircraft

    ''' <summary>Radio band labels. The Band property is a free string, so a source may also label itself by name.</summary>
    Public Const Band1090 As String = "1090"
    Public Const Band978 As String = "978"

    ' Well-known emergency squawk codes.
    Public Shared ReadOnly EmergencySquawks As String() = { "7500", "7600", "7700" }

    ''' <summary>
    ''' Strings start empty rather than Nothing so that DisplayName and the FirstNonEmpty fallbacks
    ''' in Merge can read them on a fresh instance. The nullable readings start as Nothing, and
    ''' LastPositionUtc starts at DateTime.MinValue.
    ''' </summary>
    Public Sub New()
        Me.Hex = String.Empty
        Me.Callsign = String.Empty
        Me.Registration = String.Empty
        Me.AircraftType = String.Empty
        Me.OperatorName = String.Empty
        Me.Squawk = String.Empty
        Me.Category = String.Empty
        Me.SourceName = String.Empty
        Me.Band = String.Empty
    End Sub

    ''' <summary>Mode S hex address, eg 4060B2.</summary>
    Public Property Hex As String
    Public Property Callsign As String
    Public Property Registration As String
    Public Property AircraftType As String
    Public Property OperatorName As String
    Public Property Squawk As String
    Public Property Category As String

    ''' <summary>Decimal degrees at the reported position.</summary>
    Public Property Latitude As Double
    ''' <summary>Decimal degrees at the reported position.</summary>
    Public Property Longitude As Double

    ''' <summary>Barometric altitude, feet. Nullable: absent for some sources.</summary>
    Public Property AltitudeFeet As Integer?
    Public Property IsOnGround As Boolean
    ''' <summary>Ground speed, knots. Nullable: absent for some sources.</summary>
    Public Property GroundSpeedKnots As Double?
    ''' <summary>True track / course, degrees clockwise from true north.</summary>
    Public Property TrackDegrees As Double?
    ''' <summary>Vertical rate, feet per minute.</summary>
    Public Property VerticalRateFpm As Integer?

    ''' <summary>True when the tracking source flags the aircraft as a military aircraft.</summary>
    Public Property IsMilitary As Boolean
    ''' <summary>True when the position was derived by multilateration (MLAT) rather than ADS-B/Mode S.</summary>
    Public Property IsMlat As Boolean

    ''' <summary>UTC time the position was last reported, per the source.</summary>
    Public Property LastPositionUtc As DateTime

    ''' <summary>Name of the tracking source this reading came from.</summary>
    Public Property SourceName As String

    ''' <summary>Band the source represents, eg Band1090 / Band978, or a provider name for non-ADS-B feeds.</summary>
    Public Property Band As String

    ''' <summary>True for readings taken by a local receiver rather than a network feed.</summary>
    Public Property IsFromLocalReceiver As Boolean

    ''' <summary>Best-effort display name: callsign, else registration, else hex.</summary>
    Public ReadOnly Property DisplayName As String
        Get
            ' Only the hex fallback is upper-cased. Callsign and registration are returned exactly
            ' as stored. With an empty callsign, an empty registration and Hex "4060b2", the
            ' result is "4060B2".
            If Me.Callsign.Length > 0 Then Return Me.Callsign
            If Me.Registration.Length > 0 Then Return Me.Registration
            Return Me.Hex.ToUpperInvariant()
        End Get
    End Property

    ''' <summary>Emergency name for a well-known emergency squawk (7500, 7600, 7700),
    ''' otherwise Nothing.</summary>
    Public Shared Function GetEmergencyName(ByVal squawk As String) As String
        ' Only the exact four-character strings match. A Nothing or empty squawk, or one with
        ' spaces such as " 7700", falls through to Nothing.
        Select Case squawk
            Case "7500"
                Return "HIJACK"
            Case "7600"
                Return "RADIO FAILURE"
            Case "7700"
                Return "EMERGENCY"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>Emergency name for a well-known emergency squawk, otherwise Nothing.</summary>
    Public ReadOnly Property EmergencyName As String
        Get
            ' Delegates to the shared function so that the instance property and callers holding
            ' only a squawk string use the same table.
            Return AdsbAircraft.GetEmergencyName(Me.Squawk)
        End Get
    End Property

    ''' <summary>Seconds since the aircraft was last reported.</summary>
    Public Function GetPositionAgeSeconds(ByVal nowUtc As DateTime) As Double
        ' Max clamps a negative age to zero when LastPositionUtc lies after nowUtc. For example, a
        ' report at 12:00:10 checked at 12:00:05 gives -5 s, which becomes 0. An instance whose
        ' time was never set reports a very large age.
        Return Max(0.0, (nowUtc - Me.LastPositionUtc).TotalSeconds)
    End Function

    ''' <summary>
    ''' Combine two views of the same aircraft into one best view. If either input is
    ''' Nothing the other is returned unchanged (reference identity). Otherwise the
    ''' resulting position is taken from the most recently reported view; other
    ''' fields prefer a non-empty/non-null value from the fresher view and fill gaps
    ''' from the staler one. On the same timestamp a local-receiver reading takes precedence.
    ''' </summary>
    Public Shared Function Merge(ByVal first As AdsbAircraft, ByVal second As AdsbAircraft) As AdsbAircraft
        ' When both arguments are Nothing, the result is Nothing.
        If first Is Nothing Then Return second
        If second Is Nothing Then Return first

        ' By default the first argument counts as newer. It stays newer on equal timestamps unless
        ' only the second is from a local receiver, so when both or neither are local the first
        ' wins the tie.
        Dim newer As AdsbAircraft = first
        Dim older As AdsbAircraft = second

        ' Same timestamp: a local-receiver reading takes precedence.
        If second.LastPositionUtc > first.LastPositionUtc OrElse
           (second.LastPositionUtc = first.LastPositionUtc AndAlso second.IsFromLocalReceiver AndAlso Not first.IsFromLocalReceiver) Then
            ' The second view wins when it is strictly later, or when it ties and is the only
            ' local-receiver reading.
            newer = second
            older = first
        End If

        ' Hex, latitude and longitude come only from the newer view and are never filled from the
        ' older one. Latitude and longitude therefore always form a pair from the same report.
        Dim merged As New AdsbAircraft() With {
            .Hex = newer.Hex,
            .Callsign = FirstNonEmpty(newer.Callsign, older.Callsign),
            .Registration = FirstNonEmpty(newer.Registration, older.Registration),
            .AircraftType = FirstNonEmpty(newer.AircraftType, older.AircraftType),
            .OperatorName = FirstNonEmpty(newer.OperatorName, older.OperatorName),
            .Squawk = FirstNonEmpty(newer.Squawk, older.Squawk),
            .Category = FirstNonEmpty(newer.Category, older.Category),
            .Latitude = newer.Latitude,
            .Longitude = newer.Longitude
        }

        ' Altitude: if the newer view has one, or the aircraft is on the ground, take the
        ' newer view's value (a ground Nothing is kept); otherwise fall back to the staler altitude.
        Dim alt = newer.AltitudeFeet
        ' If the newer view is airborne with no altitude and the older view had 35000, the result
        ' is 35000. If the newer view is on the ground with no altitude, the result stays Nothing.
        merged.AltitudeFeet = If(alt.HasValue OrElse newer.IsOnGround, newer.AltitudeFeet, older.AltitudeFeet)
        ' The ground flag follows the newer view alone, matching the position it describes.
        merged.IsOnGround = newer.IsOnGround

        ' Speed, track and vertical rate: prefer a non-null value from the newer view,
        ' otherwise fall back to the staler view's last-known value.
        Dim gs = newer.GroundSpeedKnots
        ' The fallback can carry an old value forward. A newer view with no speed and an older one
        ' at 420 knots gives 420.
        merged.GroundSpeedKnots = If(gs.HasValue, gs, older.GroundSpeedKnots)
        Dim trk = newer.TrackDegrees
        merged.TrackDegrees = If(trk.HasValue, trk, older.TrackDegrees)
        Dim vr = newer.VerticalRateFpm
        merged.VerticalRateFpm = If(vr.HasValue, vr, older.VerticalRateFpm)

        ' The military flag is sticky. Once either view sets it, every later merge that includes
        ' the result keeps it set.
        merged.IsMilitary = newer.IsMilitary OrElse older.IsMilitary
        ' MLAT describes how the position was obtained, so it follows the newer view that supplied
        ' the position.
        merged.IsMlat = newer.IsMlat

        ' The result keeps the newer view's time so that it can take part correctly in a later
        ' Merge call.
        merged.LastPositionUtc = newer.LastPositionUtc
        ' SourceName names the reading that supplied the position and is not filled from the older
        ' view. Band, by contrast, is filled when the newer view has none.
        merged.SourceName = newer.SourceName
        merged.Band = FirstNonEmpty(newer.Band, older.Band)
        ' The result counts as local in later tie-breaks only if its newer view was local.
        merged.IsFromLocalReceiver = newer.IsFromLocalReceiver

        Return merged
    End Function

    ''' <summary>Return the preferred string when it's non-empty, otherwise fall back to the other (empty if both null).</summary>
    Private Shared Function FirstNonEmpty(ByVal preferred As String, ByVal fallback As String) As String
        ' Only null and empty count as missing. A whitespace-only preferred value such as " "
        ' still wins.
        If Not String.IsNullOrEmpty(preferred) Then Return preferred
        ' Coalesces a Nothing fallback to empty, so the merged strings are never Nothing.
        Return If(fallback, String.Empty)
    End Function

End Class
