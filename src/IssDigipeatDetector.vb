''' <summary>
''' Detects when one of our own station's packets has been repeated (heard via digipeater)
''' by the ISS station (RS0ISS). Used to mark the station pin on the map so users can see
''' accurately that their packet reached the station via the satellite.
''' 
''' Detection: path contains RS0ISS with a '*' suffix (already-repeated indicator), e.g.,
'''   M0XXX-1>APRS,RS0ISS*,qAS::...
''' 
''' We de-duplicate so that picking up the same packet from multiple TNCs/portals only
''' triggers the alert once (10-minute de-dup window keyed on callsign + payload).
''' </summary>
Friend NotInheritable Class IssDigipeatDetector

    ''' <summary>
    ''' Matched against the base callsign of each starred path segment after upper-casing and SSID
    ''' removal, so "rs0iss-4*" also counts as a repeat by this station.
    ''' </summary>
    Friend Const DigipeaterCallsign As String = "RS0ISS"

    Private Const DuplicateWindowMinutes As Double = 10.0

    ''' <summary>
    ''' Key = callsign>payload; value = when it was first seen (UTC)
    ''' </summary>
    Private Shared ReadOnly _lock As New Object
    ''' <summary>
    ''' Shared by every caller and guarded by _lock. Each key's value is the time of its first
    ''' sighting; a repeat never refreshes it, so the window runs from the first alert and not from
    ''' the latest copy.
    ''' </summary>
    Private Shared ReadOnly _recent As New Generic.Dictionary(Of String, Date)(StringComparer.Ordinal)

    ''' <summary>
    ''' The private constructor stops instances from being created, so the type is used only through
    ''' its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True if the APRS path contains RS0ISS with a '*' suffix (i.e., already seen by RS0ISS)
    ''' </summary>
    Friend Shared Function IsRepeatedByIss(path As String) As Boolean
        If String.IsNullOrWhiteSpace(path) Then Return False
        Dim segments = path.Split(","c)
        For Each seg In segments
            ' The slashed "Ø" is folded to digit 0 so that callsigns typed with a slashed zero
            ' still compare equal.
            Dim s = seg.Trim().ToUpperInvariant().Replace("Ø", "0")
            If s.EndsWith("*", StringComparison.Ordinal) Then
                ' TrimEnd removes every trailing star before the SSID is cut. For example,
                ' "RS0ISS-4*" becomes "RS0ISS" and matches, while a bare "RS0ISS" without a star
                ' is skipped at the check above.
                If BaseCallsign(s.TrimEnd("*"c)) = DigipeaterCallsign Then Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True if packetCallsign (with or without SSID) is our own callsign (myCallsign)
    ''' </summary>
    Friend Shared Function IsMyCallsign(packetCallsign As String, myCallsign As String) As Boolean
        Dim myBaseCallsign = BaseCallsign(myCallsign)
        ' An empty or blank own callsign never matches, so a packet with a missing callsign cannot
        ' look like ours.
        If myBaseCallsign.Length = 0 Then Return False
        Return BaseCallsign(packetCallsign) = myBaseCallsign
    End Function

    ''' <summary>
    ''' Returns True if this packet should be alerted (i.e., it is our own packet repeated by
    ''' the ISS and we have not alerted recently for the same packet).
    ''' Thread-safe de-duplication over a rolling 10-minute window.
    ''' </summary>
    Friend Shared Function ShouldAlert(packetCallsign As String, myCallsign As String, path As String, payload As String, nowUtc As Date) As Boolean
        If Not IsMyCallsign(packetCallsign, myCallsign) Then Return False
        If Not IsRepeatedByIss(path) Then Return False

        ' The key uses the base callsign, so the same payload sent from two SSIDs of one station
        ' is de-duplicated together. A null payload becomes an empty string.
        Dim key = BaseCallsign(packetCallsign) & ">" & (If(payload, String.Empty).Trim())
        SyncLock _lock
            ' Purge entries older than window
            For Each expiredKey In _recent.Where(Function(pair) (nowUtc - pair.Value).TotalMinutes > DuplicateWindowMinutes).Select(Function(pair) pair.Key).ToList()
                _recent.Remove(expiredKey)
            Next

            If _recent.ContainsKey(key) Then Return False
            _recent(key) = nowUtc
            Return True
        End SyncLock
    End Function

    Private Shared Function BaseCallsign(callsign As String) As String
        Dim s = (If(callsign, String.Empty)).Trim().ToUpperInvariant().Replace("Ø", "0")
        ' Only the first dash marks the SSID, so "M0XXX-1" gives "M0XXX". Null input gives an
        ' empty string.
        Dim dash = s.IndexOf("-"c)
        If dash < 0 Then Return s
        Return s.Substring(0, dash)
    End Function

End Class
