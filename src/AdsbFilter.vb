Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Decides whether an <see cref="AdsbAircraft"/> matches an <see cref="AdsbFilterProfile"/>.
''' An empty list means "not filtering on that list" -- so a brand new, empty
''' profile lets every aircraft through.
''' </summary>
Public NotInheritable Class AdsbFilter

    ''' <summary>
    ''' The constructor is private, so the class cannot be created and only its shared members
    ''' are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Matches(aircraft As AdsbAircraft, profile As AdsbFilterProfile) As Boolean
        ' A missing aircraft or a missing profile never matches, so that aircraft is hidden
        ' rather than causing an error.
        If aircraft Is Nothing OrElse profile Is Nothing Then Return False

        ' When include rules are on, an aircraft must pass at least one of them:
        ' a listed squawk, a callsign prefix, an aircraft type or an operator.
        If profile.HasIncludeRules Then
            ' In VB AndAlso binds tighter than OrElse, so this reads as (squawk known AndAlso
            ' listed) OrElse callsign OrElse type OrElse operator; e.g. a listed squawk "7700"
            ' passes even when the callsign, type and operator all miss.
            Dim passesASingleIncludeFilter As Boolean
            passesASingleIncludeFilter = aircraft.Squawk.Length > 0 AndAlso profile.IncludeSquawks.Contains(aircraft.Squawk) OrElse
                                         StartsWithAny(aircraft.Callsign, profile.IncludeCallsignPrefixes) OrElse
                                         EqualsAny(aircraft.AircraftType, profile.IncludeAircraftTypes) OrElse
                                         ContainsAny(aircraft.OperatorName, profile.IncludeOperators)
            If Not passesASingleIncludeFilter Then Return False
        End If

        ' Now the exclude rules.
        If profile.IsHidingGroundTraffic AndAlso aircraft.IsOnGround Then Return False

        ' Altitude limit, when it is set and the aircraft's altitude is known.
        If profile.MaxAltitudeFeet.HasValue AndAlso aircraft.AltitudeFeet.HasValue Then
            ' An unknown altitude is never hidden by the limit; with a limit of 10000, an
            ' aircraft at 12000 is dropped, one at exactly 10000 is kept, and one with no
            ' altitude is kept.
            If aircraft.AltitudeFeet.Value > profile.MaxAltitudeFeet.Value Then Return False
        End If

        ' Speed limit, when it is set and the aircraft's speed is known.
        If profile.MaxSpeedKnots.HasValue AndAlso aircraft.GroundSpeedKnots.HasValue Then
            ' Works the same way as the altitude check: a speed equal to the limit passes, and
            ' an unknown speed always passes.
            If aircraft.GroundSpeedKnots.Value > profile.MaxSpeedKnots.Value Then Return False
        End If

        ' Passed every rule, so show it.
        Return True
    End Function

    Private Shared Function StartsWithAny(value As String, prefixes As IReadOnlyList(Of String)) As Boolean
        ' A null or empty value never matches, and an empty list also gives False, so an
        ' include list that is left empty adds nothing to the include test.
        If String.IsNullOrEmpty(value) Then Return False
        For Each prefix As String In prefixes
            ' The prefix test ignores case, so the entry "baw" matches the callsign "BAW123".
            If value.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Shared Function EqualsAny(value As String, candidates As IReadOnlyList(Of String)) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        For Each candidate As String In candidates
            ' The whole value must equal an entry, ignoring case, so the entry "B73" does not
            ' match the type "B738".
            If String.Equals(value, candidate, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Shared Function ContainsAny(value As String, words As IReadOnlyList(Of String)) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        For Each word As String In words
            ' Matches a piece of text anywhere in the name, ignoring case; an empty word would
            ' match every name, because IndexOf returns 0 for it, and ParseWordList never
            ' stores one.
            If value.IndexOf(word, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Next
        Return False
    End Function

End Class
