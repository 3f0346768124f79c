''' <summary>
''' Decides whether a station's position packet should be rejected as a repeat or as an out-of-order
''' older report, returning a readable reason, or an empty string to accept it. Each callsign has a
''' StationHistory holding recently accepted packet keys with their acceptance times, the last
''' decoded packet timestamp and a count of consecutive older-timestamp rejections.
''' GetRejectionReason builds a key, sweeps stale stations, prunes the station's own history,
''' applies both checks only when the packet would move the station, and records every accepted
''' packet. Histories are bounded by a 30-minute window and 20 keys per station, measured against
''' the utcNow argument.
''' </summary>
Friend NotInheritable Class PositionDuplicateFilter

    Private NotInheritable Class StationHistory
        ''' <summary>
        ''' Maps each packet key (destination plus information field) to the UTC time it was last
        ''' accepted.
        ''' </summary>
        Public ReadOnly Packets As New Dictionary(Of String, Date)(StringComparer.Ordinal)
        ''' <summary>
        ''' Absolute time decoded from the last accepted timestamped packet; Nothing when none has
        ''' been seen within the window.
        ''' </summary>
        Public LastPacketTime As Date?
        Public LastAcceptedUtc As Date
        ''' <summary>
        ''' Counts older-timestamp rejections since the last accepted timestamped packet; once it
        ''' reaches MaximumConsecutiveOlderPackets, the next older packet is accepted and becomes
        ''' the new reference.
        ''' </summary>
        Public ConsecutiveOlderPackets As Integer
    End Class

    Private Const HistoryWindowMinutes As Integer = 30
    Private Const MaximumHistoryEntries As Integer = 20
    Private Const MaximumConsecutiveOlderPackets As Integer = 3
    Private Const SweepIntervalMinutes As Integer = 10
    Private Const TimestampLength As Integer = 8
    Friend Const SamePositionKm As Double = 0.001

    Private ReadOnly _histories As Dictionary(Of String, StationHistory) =
        New Dictionary(Of String, StationHistory)(StringComparer.Ordinal)
    ''' <summary>
    ''' The first sweep runs only once utcNow is at least ten minutes past this construction-time
    ''' value.
    ''' </summary>
    Private _lastSweepUtc As Date = Date.UtcNow

    ''' <summary>
    ''' Never throws: any error is logged and the packet is accepted with an empty reason.
    ''' </summary>
    Friend Function GetRejectionReason(callsign As String, packetLine As String,
                                       wouldMoveStation As Boolean, utcNow As Date) As String
        Try
            Dim infoField As String = String.Empty
            Dim packetKey As String = BuildKey(packetLine, infoField)
            ' Packets with no usable key, including objects (;) and items ()), are accepted
            ' without touching any history.
            If packetKey Is Nothing Then Return String.Empty

            SweepIfDue(utcNow)

            Dim history As StationHistory = Nothing
            If Not _histories.TryGetValue(callsign, history) Then
                history = New StationHistory()
                _histories(callsign) = history
            End If
            ' Pruning before the checks ensures a duplicate older than 30 minutes no longer counts
            ' and a stale timestamp reference is forgotten.
            Prune(history, utcNow)

            Dim packetTime As Date? = TryParsePacketTime(infoField, utcNow)

            ' Packets that would not move the station skip both checks but are still recorded
            ' below, so a later moving copy of one counts as a duplicate.
            If wouldMoveStation Then
                Dim acceptedUtc As Date
                If history.Packets.TryGetValue(packetKey, acceptedUtc) Then
                    Return "identical to a packet accepted " &
                           (utcNow - acceptedUtc).TotalMinutes.ToString("0.0", Globalization.CultureInfo.InvariantCulture) &
                           " min ago"
                End If

                ' If the previous report is stamped 12:00 and this one 11:50, the 10-minute
                ' difference causes a rejection and the counter rises. After three such rejections
                ' in a row, the fourth older packet passes, sets LastPacketTime to 11:50 and
                ' resets the counter. Differences over 30 minutes are accepted at once.
                If packetTime IsNot Nothing AndAlso history.LastPacketTime IsNot Nothing Then
                    Dim timeDifference As TimeSpan = history.LastPacketTime.Value - packetTime.Value
                    If timeDifference > TimeSpan.Zero AndAlso
                       timeDifference.TotalMinutes <= HistoryWindowMinutes AndAlso
                       history.ConsecutiveOlderPackets < MaximumConsecutiveOlderPackets Then
                        history.ConsecutiveOlderPackets += 1
                        Return "its time is " &
                               timeDifference.TotalMinutes.ToString("0.0", Globalization.CultureInfo.InvariantCulture) &
                               " min older than the station's previous report"
                    End If
                End If
            End If

            ' Re-accepting a key refreshes its time, which keeps it inside the window.
            history.Packets(packetKey) = utcNow
            history.LastAcceptedUtc = utcNow
            ' Packets without a timestamp leave the reference time and the counter unchanged.
            If packetTime IsNot Nothing Then
                history.LastPacketTime = packetTime
                history.ConsecutiveOlderPackets = 0
            End If

            ' Removing one entry is enough because each call adds at most one key.
            If history.Packets.Count > MaximumHistoryEntries Then RemoveOldestEntry(history)

            Return String.Empty
        Catch ex As Exception
            Log("!!Error in PositionDuplicateFilter.GetRejectionReason for " & callsign & ": " & ex.Message)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' "SRC&gt;DEST,WIDE1-1:!payload" gives "DEST:!payload"; dropping the digipeater path makes the
    ''' same packet heard over different routes produce one key. infoField is set whenever a colon
    ''' follows the first character, even when Nothing is returned.
    ''' </summary>
    Private Shared Function BuildKey(packetLine As String, ByRef infoField As String) As String
        If String.IsNullOrEmpty(packetLine) Then Return Nothing

        Dim separator As Integer = packetLine.IndexOf(":"c)
        If separator < 1 Then Return Nothing

        infoField = packetLine.Substring(separator + 1).TrimEnd(ControlChars.Cr, ControlChars.Lf)
        If infoField.Length = 0 OrElse infoField(0) = ";"c OrElse infoField(0) = ")"c Then
            Return Nothing
        End If

        Dim header As String = packetLine.Substring(0, separator)
        Dim fromDelimiter As Integer = header.IndexOf(">"c)
        If fromDelimiter < 0 Then Return Nothing

        Dim digipeaterDelimiter As Integer = header.IndexOf(","c, fromDelimiter)
        If digipeaterDelimiter < 0 Then digipeaterDelimiter = header.Length
        Return header.Substring(fromDelimiter + 1, digipeaterDelimiter - fromDelimiter - 1) & ":" & infoField
    End Function

    ''' <summary>
    ''' Decodes a "/" or "@" timestamp into absolute UTC, or returns Nothing. In the z format the
    ''' six digits are day, hour and minute; in the h format the same three pairs are used as hour,
    ''' minute and second.
    ''' </summary>
    Private Shared Function TryParsePacketTime(infoField As String, utcNow As Date) As Date?
        If infoField.Length < TimestampLength Then Return Nothing
        If infoField(0) <> "/"c AndAlso infoField(0) <> "@"c Then Return Nothing

        Dim timeType As Char = infoField(7)
        If timeType <> "z"c AndAlso timeType <> "h"c Then Return Nothing

        For index As Integer = 1 To 6
            If infoField(index) < "0"c OrElse infoField(index) > "9"c Then Return Nothing
        Next

        Dim dayOfMonth As Integer = TwoDigits(infoField, 1)
        Dim hour As Integer = TwoDigits(infoField, 3)
        Dim minute As Integer = TwoDigits(infoField, 5)
        Dim best As Date? = Nothing

        If timeType = "z"c Then
            If dayOfMonth < 1 OrElse dayOfMonth > 31 OrElse hour > 23 OrElse minute > 59 Then Return Nothing

            ' The month is not sent, so the day is tried in the previous, current and next month,
            ' and the candidate closest to utcNow wins; a month too short for that day is skipped.
            For monthOffset As Integer = -1 To 1
                Dim candidateMonth As Date = New Date(utcNow.Year, utcNow.Month, 1, 0, 0, 0, DateTimeKind.Utc).
                    AddMonths(monthOffset)
                If dayOfMonth > Date.DaysInMonth(candidateMonth.Year, candidateMonth.Month) Then Continue For

                Dim candidate As New Date(candidateMonth.Year, candidateMonth.Month, dayOfMonth, hour, minute, 0,
                                          DateTimeKind.Utc)
                If best Is Nothing OrElse Math.Abs((candidate - utcNow).Ticks) < Math.Abs((best.Value - utcNow).Ticks) Then
                    best = candidate
                End If
            Next
        Else
            If dayOfMonth > 23 OrElse hour > 59 OrElse minute > 59 Then Return Nothing

            ' The date is likewise taken from yesterday, today or tomorrow: at 00:05 UTC, 235900h
            ' resolves to 23:59:00 yesterday, six minutes earlier.
            For dayOffset As Integer = -1 To 1
                Dim candidateDay As Date = utcNow.Date.AddDays(dayOffset)
                Dim candidate As New Date(candidateDay.Year, candidateDay.Month, candidateDay.Day,
                                          dayOfMonth, hour, minute, DateTimeKind.Utc)
                If best Is Nothing OrElse Math.Abs((candidate - utcNow).Ticks) < Math.Abs((best.Value - utcNow).Ticks) Then
                    best = candidate
                End If
            Next
        End If

        Return best
    End Function

    ''' <summary>
    ''' Converts two characters already checked as digits, so "07" gives 0 * 10 + 7 = 7.
    ''' </summary>
    Private Shared Function TwoDigits(text As String, startIndex As Integer) As Integer
        Return (AscW(text(startIndex)) - AscW("0"c)) * 10 + (AscW(text(startIndex + 1)) - AscW("0"c))
    End Function

    Private Shared Sub Prune(history As StationHistory, utcNow As Date)
        If history.Packets.Count = 0 AndAlso history.LastPacketTime Is Nothing Then Return

        Dim cutoffUtc As Date = utcNow.AddMinutes(-HistoryWindowMinutes)
        Dim expiredKeys As List(Of String) = history.Packets.
            Where(Function(entry) entry.Value < cutoffUtc).
            Select(Function(entry) entry.Key).
            ToList()
        For Each expiredKey As String In expiredKeys
            history.Packets.Remove(expiredKey)
        Next

        ' Once nothing has been accepted for 30 minutes, the timestamp reference is dropped, so
        ' older-time rejection cannot apply until a new timestamped packet is accepted.
        If history.LastAcceptedUtc < cutoffUtc Then
            history.LastPacketTime = Nothing
            history.ConsecutiveOlderPackets = 0
        End If
    End Sub

    ''' <summary>
    ''' Drops the key with the earliest acceptance time; it is only called when the dictionary holds
    ''' more than twenty entries.
    ''' </summary>
    Private Shared Sub RemoveOldestEntry(history As StationHistory)
        Dim oldestKey As String = history.Packets.OrderBy(Function(entry) entry.Value).First().Key
        history.Packets.Remove(oldestKey)
    End Sub

    ''' <summary>
    ''' Runs at most once per ten minutes of utcNow and removes whole histories with no packet
    ''' accepted in the last 30 minutes, which bounds memory for stations that stop transmitting.
    ''' </summary>
    Private Sub SweepIfDue(utcNow As Date)
        If (utcNow - _lastSweepUtc).TotalMinutes < SweepIntervalMinutes Then Return

        _lastSweepUtc = utcNow
        Dim cutoffUtc As Date = utcNow.AddMinutes(-HistoryWindowMinutes)
        Dim staleStations As List(Of String) = _histories.
            Where(Function(entry) entry.Value.LastAcceptedUtc < cutoffUtc).
            Select(Function(entry) entry.Key).
            ToList()
        For Each staleStation As String In staleStations
            _histories.Remove(staleStation)
        Next
    End Sub

End Class
