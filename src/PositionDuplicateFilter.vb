'------------------------------------------------------------------------------------------------------------------
' Received packets are frequently heard again through different stations. This filter rejects a station report
' that repeats a packet already accepted from that station, and a report whose embedded time is older than the
' station's previous report.
'------------------------------------------------------------------------------------------------------------------

Imports System.Globalization

''' <summary>
''' State of the per-station packet duplicate filter.
''' </summary>
Friend NotInheritable Class PositionDuplicateFilter

    ''' <summary>History period involved in position and time duplication checking.</summary>
    Private Const HistoryWindowMinutes As Integer = 30

    ''' <summary>Maximum number of packets kept per station, as a safeguard.</summary>
    Private Const MaximumHistoryEntries As Integer = 20

    ''' <summary>
    ''' Number of consecutive packets from a station whose embedded time is older than the
    ''' station's last report that are rejected before such packets are accepted again.
    ''' </summary>
    Private Const MaximumConsecutiveOlderPackets As Integer = 3

    ''' <summary>Interval at which out-of-window station history is removed.</summary>
    Private Const SweepIntervalMinutes As Integer = 10

    ''' <summary>Length of the HHMMSSz or HHMMSSh timestamp at the start of a time-stamped APRS information field.</summary>
    Private Const TimestampLength As Integer = 8

    ' The maximum allowed discrepancy between reports to be considered a repetition of the same point.
    Friend Const SamePositionKm As Double = 0.001

    ''' <summary>
    ''' Holds per-station history. Packets maps each packet key to the UTC time it was last
    ''' recorded. LastPacketTime is the embedded time of the last recorded time-stamped packet.
    ''' LastAcceptedUtc is when any packet was last recorded, and ConsecutiveOlderPackets counts the
    ''' current run of older-time rejections.
    ''' </summary>
    Private NotInheritable Class StationHistory

        ''' <summary>
        ''' Ordinal comparison means two packets differing only in letter case are treated as
        ''' different packets.
        ''' </summary>
        Public ReadOnly Packets As New Dictionary(Of String, DateTime)(StringComparer.Ordinal)
        Public LastPacketTime As DateTime?
        Public LastAcceptedUtc As DateTime
        Public ConsecutiveOlderPackets As Integer

    End Class

    Private ReadOnly _histories As New Dictionary(Of String, StationHistory)(StringComparer.Ordinal)
    ''' <summary>
    ''' Starts at construction time, so the first sweep runs once a supplied utcNow is at least ten
    ''' minutes past this moment.
    ''' </summary>
    Private _lastSweepUtc As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' Decide whether this station report repeats a packet already accepted from the same station
    ''' within the window, or carries an embedded time older than the station's previous report.
    ''' When <paramref name="wouldMoveStation"/> is False the report is only recorded, never rejected.
    ''' </summary>
    ''' <returns>An explanation if the report should be rejected; otherwise an empty string.</returns>
    Friend Function GetRejectionReason(ByVal callsign As String, ByVal packetLine As String, ByVal wouldMoveStation As Boolean, ByVal utcNow As DateTime) As String
        Try
            Dim infoField As String = String.Empty
            ' BuildKey returns Nothing for unparseable lines and for object and item reports.
            ' These return before the sweep and are never recorded or rejected.
            Dim duplicateKey As String = BuildKey(packetLine, infoField)
            If duplicateKey Is Nothing Then Return String.Empty

            ' The sweep runs before the lookup, so a station dropped here is given a fresh history
            ' below.
            SweepIfDue(utcNow)

            Dim callsignHistory As StationHistory = Nothing
            If Not _histories.TryGetValue(callsign, callsignHistory) Then
                callsignHistory = New StationHistory()
                _histories(callsign) = callsignHistory
            End If

            ' Pruning before the duplicate check means a packet first recorded more than 30
            ' minutes ago no longer counts as a repeat.
            Prune(callsignHistory, utcNow)

            ' The time is parsed even when the report cannot be rejected, because an accepted
            ' report still updates LastPacketTime.
            Dim packetTime As DateTime? = TryParsePacketTime(infoField, utcNow)

            If wouldMoveStation Then
                Dim lastAccepted As DateTime
                ' A repeat is an exact match of destination and information field. The digipeater
                ' path plays no part.
                If callsignHistory.Packets.TryGetValue(duplicateKey, lastAccepted) Then
                    Return "identical to a packet accepted " & (utcNow - lastAccepted).TotalMinutes.ToString("0.0", CultureInfo.InvariantCulture) & " min ago"
                End If

                ' The older-time check needs both an embedded time in this packet and a remembered
                ' time from the station. Packets without a timestamp pass this step.
                If packetTime.HasValue AndAlso callsignHistory.LastPacketTime.HasValue Then
                    Dim timeDelta As TimeSpan = callsignHistory.LastPacketTime.Value - packetTime.Value
                    ' For example, with a last time of 12:10:00 and a packet at 12:05:00, the
                    ' delta is 5 min, so the packet is rejected and the count rises to 1. An equal
                    ' time (zero delta) or a gap over 30 minutes is accepted. After three
                    ' rejections in a row, the fourth older packet is accepted.
                    If timeDelta > TimeSpan.Zero AndAlso timeDelta.TotalMinutes <= HistoryWindowMinutes AndAlso
                            callsignHistory.ConsecutiveOlderPackets < MaximumConsecutiveOlderPackets Then
                        callsignHistory.ConsecutiveOlderPackets += 1
                        Return "its time is " & timeDelta.TotalMinutes.ToString("0.0", CultureInfo.InvariantCulture) & " min older than the station's previous report"
                    End If
                End If
            End If

            ' Reports are recorded even when wouldMoveStation is False. Recording the same key
            ' again refreshes its time and extends its 30-minute window.
            callsignHistory.Packets(duplicateKey) = utcNow
            callsignHistory.LastAcceptedUtc = utcNow

            If packetTime.HasValue Then
                ' LastPacketTime can move backwards here when an older packet is accepted once the
                ' rejection limit is reached. That older time then becomes the new baseline.
                callsignHistory.LastPacketTime = packetTime
                callsignHistory.ConsecutiveOlderPackets = 0
            End If

            ' Each call adds at most one key, so removing a single oldest entry keeps the count at
            ' 20 or fewer.
            If callsignHistory.Packets.Count > MaximumHistoryEntries Then
                RemoveOldestEntry(callsignHistory)
            End If

            Return String.Empty

        Catch ex As Exception
            functions.Log("!!Error in PositionDuplicateFilter.GetRejectionReason for " & callsign & ": " & ex.Message)
            ' On any error the report is accepted rather than rejected.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Build the identity of a packet from its destination field and information field. The
    ''' digipeater path is left out, as it differs for identical reports heard through different stations.
    ''' </summary>
    Private Shared Function BuildKey(ByVal packetLine As String, ByRef infoField As String) As String
        If String.IsNullOrEmpty(packetLine) Then Return Nothing

        Dim colonIndex As Integer = packetLine.IndexOf(":"c)
        ' No colon, or a colon at position 0, leaves no header to take a destination from.
        If colonIndex < 1 Then Return Nothing

        ' Trailing CR and LF are stripped so that line endings do not make otherwise identical
        ' packets differ.
        infoField = packetLine.Substring(colonIndex + 1).TrimEnd(ControlChars.Cr, ControlChars.Lf)
        ' In APRS, ';' starts an object report and ')' an item report. Both name another entity
        ' rather than the sending station, so they are never filtered.
        If infoField.Length = 0 OrElse infoField(0) = ";"c OrElse infoField(0) = ")"c Then
            Return Nothing
        End If

        ' The first colon ends the header, so colons inside the information field stay part of
        ' that field.
        Dim pathSection As String = packetLine.Substring(0, colonIndex)
        Dim pathStart As Integer = pathSection.IndexOf(">"c)
        If pathStart < 0 Then Return Nothing

        ' For "SRC>DST,PATH:data" the key is "DST:data". Without a comma, the destination runs to
        ' the end of the header.
        Dim pathEnd As Integer = pathSection.IndexOf(","c, pathStart)
        If pathEnd < 0 Then pathEnd = pathSection.Length

        Return pathSection.Substring(pathStart + 1, pathEnd - pathStart - 1) & ":" & infoField
    End Function

    ''' <summary>
    ''' Only position reports starting with '/' or '@' whose seventh character after that is 'z' or
    ''' 'h' yield a time. Any other form returns Nothing.
    ''' </summary>
    Private Shared Function TryParsePacketTime(ByVal infoField As String, ByVal utcNow As DateTime) As DateTime?
        If infoField.Length < TimestampLength Then Return Nothing
        If infoField(0) <> "/"c AndAlso infoField(0) <> "@"c Then Return Nothing

        Dim timeMode As Char = infoField(7)
        If timeMode <> "z"c AndAlso timeMode <> "h"c Then Return Nothing

        ' Checking all six digits first ensures that TwoDigits only ever sees '0' to '9'.
        For index As Integer = 1 To 6
            If infoField(index) < "0"c OrElse infoField(index) > "9"c Then Return Nothing
        Next

        Dim first As Integer = TwoDigits(infoField, 1)
        Dim second As Integer = TwoDigits(infoField, 3)
        Dim third As Integer = TwoDigits(infoField, 5)

        Dim bestTime As DateTime? = Nothing
        If timeMode = "z"c Then
            ' In 'z' mode the three pairs are day, hour and minute. In 'h' mode, below, they are
            ' hour, minute and second.
            If first < 1 OrElse first > 31 OrElse second > 23 OrElse third > 59 Then Return Nothing

            ' The previous, current and next months are tried, skipping any month too short for
            ' the day. For example, at 00:10 UTC on March 1, "282350z" gives Feb 28 23:50, Mar 28
            ' 23:50 and Apr 28 23:50. Feb 28 is 20 minutes away and wins.
            For monthOffset As Integer = -1 To 1
                ' Building from day 1 keeps AddMonths from clamping the day before it is replaced.
                Dim monthStart As New DateTime(utcNow.Year, utcNow.Month, 1, 0, 0, 0, DateTimeKind.Utc)
                Dim triedMonth As DateTime = monthStart.AddMonths(monthOffset)
                If first > DateTime.DaysInMonth(triedMonth.Year, triedMonth.Month) Then Continue For

                Dim triedTime As New DateTime(triedMonth.Year, triedMonth.Month, first, second, third, 0, DateTimeKind.Utc)
                ' The strict less-than keeps the earlier candidate when two are equally far from
                ' utcNow.
                If bestTime Is Nothing OrElse Math.Abs((triedTime - utcNow).Ticks) < Math.Abs((bestTime.Value - utcNow).Ticks) Then
                    bestTime = triedTime
                End If
            Next
        Else
            If first > 23 OrElse second > 59 OrElse third > 59 Then Return Nothing

            ' Yesterday, today and tomorrow are tried. At 00:05:00, "235900h" resolves to
            ' yesterday 23:59:00, six minutes earlier, rather than today or tomorrow.
            For dayOffset As Integer = -1 To 1
                Dim triedDate As DateTime = utcNow.Date.AddDays(dayOffset)
                Dim triedTime As New DateTime(triedDate.Year, triedDate.Month, triedDate.Day, first, second, third, DateTimeKind.Utc)
                If bestTime Is Nothing OrElse Math.Abs((triedTime - utcNow).Ticks) < Math.Abs((bestTime.Value - utcNow).Ticks) Then
                    bestTime = triedTime
                End If
            Next
        End If

        Return bestTime
    End Function

    Private Shared Function TwoDigits(ByVal text As String, ByVal startIndex As Integer) As Integer
        ' Converts two ASCII digits, so "07" gives 7.
        Return (AscW(text(startIndex)) - AscW("0"c)) * 10 + (AscW(text(startIndex + 1)) - AscW("0"c))
    End Function

    Private Shared Sub Prune(ByVal history As StationHistory, ByVal utcNow As DateTime)
        ' Skips the work for a history that holds nothing.
        If history.Packets.Count = 0 AndAlso history.LastPacketTime Is Nothing Then Return

        Dim cutoff As DateTime = utcNow.AddMinutes(-HistoryWindowMinutes)

        ' ToList materializes the keys first, so the dictionary is not modified while it is being
        ' enumerated.
        Dim expired As List(Of String) = (From entry In history.Packets Where entry.Value < cutoff Select entry.Key).ToList()
        For Each key In expired
            history.Packets.Remove(key)
        Next

        ' A station silent for the whole window loses its time baseline and rejection count, so
        ' its next time-stamped packet is never judged older.
        If history.LastAcceptedUtc < cutoff Then
            history.LastPacketTime = Nothing
            history.ConsecutiveOlderPackets = 0
        End If
    End Sub

    Private Shared Sub RemoveOldestEntry(ByVal history As StationHistory)
        ' Runs only when the count exceeds 20, so First always finds an entry. Among entries with
        ' equal times, the first one enumerated is removed.
        Dim oldestKey As String = (From entry In history.Packets Order By entry.Value).First().Key
        history.Packets.Remove(oldestKey)
    End Sub

    Private Sub SweepIfDue(ByVal utcNow As DateTime)
        ' If utcNow is earlier than the last sweep, the difference is negative, so no sweep runs.
        If (utcNow - _lastSweepUtc).TotalMinutes < SweepIntervalMinutes Then Return

        _lastSweepUtc = utcNow

        Dim cutoff As DateTime = utcNow.AddMinutes(-HistoryWindowMinutes)
        ' Removes whole stations whose last recorded report is older than the window. Their packet
        ' keys and time baselines go with them.
        Dim expiredStationIds As List(Of String) = (From entry In _histories Where entry.Value.LastAcceptedUtc < cutoff Select entry.Key).ToList()
        For Each stationId In expiredStationIds
            _histories.Remove(stationId)
        Next
    End Sub

End Class
