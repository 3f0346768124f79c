Imports System.Text

''' <summary>
''' One object report, ready to be sent, or a stop for an object already given to APRS.
''' A stop report keeps the object's name and only changes its information
''' field to a killed report. IsKill is true when the object is marked dead;
''' Reason then says why, and can be empty when the aircraft was deselected by hand.
''' </summary>
Public NotInheritable Class AdsbAprsObjectReport
    Public ReadOnly Property Aircraft As AdsbAircraft
    Public ReadOnly Property ObjectName As String
    Public ReadOnly Property InfoField As String
    Public ReadOnly Property IsKill As Boolean
    Public ReadOnly Property Reason As String

    Public Sub New(aircraft As AdsbAircraft, objectName As String, infoField As String, isKill As Boolean, reason As String)
        Me.Aircraft = aircraft
        Me.ObjectName = objectName
        Me.InfoField = infoField
        Me.IsKill = isKill
        Me.Reason = If(reason, String.Empty)
    End Sub
End Class

''' <summary>
''' Relays selected ADS-B aircraft to APRS as object reports, each according to its interval,
''' and at most one report per tick. It does not send anything itself: every report that is
''' due is handed to the form through ObjectReady, and the form sends it.
''' Object names are chosen here as well, so that no two relayed aircraft
''' share a name, as that can only be decided when every relayed aircraft is known.
''' </summary>
Public NotInheritable Class AdsbAprsRelayService
    Implements IDisposable

    ''' <summary>
    ''' Timer period. Only one report goes out per tick, so five due aircraft take up to 50 seconds
    ''' to all be sent.
    ''' </summary>
    Private Const TickSeconds As Integer = 10
    ''' <summary>
    ''' A position older than this is not sent. The aircraft stays selected until the 300-second
    ''' limit below removes it.
    ''' </summary>
    Private Const FreshPositionSeconds As Double = 90
    Private Const StopAfterNoPositionSeconds As Double = 300
    Private Const StopAfterOnGroundSeconds As Double = 300
    ''' <summary>
    ''' Object names are cut to this width by MakeObjectName and padded to it in the information
    ''' field.
    ''' </summary>
    Private Const ObjectNameLength As Integer = 9
    Private Const MaxCommentLength As Integer = 43
    Private Const PrimarySymbolTable As String = "/"
    ''' <summary>
    ''' Fixed status characters after the object name: "*" marks a live object and "_" a killed one.
    ''' </summary>
    Private Const LiveStatus As String = "*"
    Private Const KilledStatus As String = "_"

    ''' <summary>
    ''' Per-aircraft relay state. A LastSentUtc of Date.MinValue means nothing has been sent yet,
    ''' which decides both send priority and whether a killed report is needed.
    ''' </summary>
    Private NotInheritable Class RelayEntry
        Public Property Aircraft As AdsbAircraft
        Public Property ObjectName As String = String.Empty
        Public Property LastSentUtc As Date = Date.MinValue
        Public Property LastSentPositionUtc As Date = Date.MinValue
        ''' <summary>
        ''' Set on the first tick that finds the aircraft on the ground, and cleared on the first
        ''' tick that finds it airborne.
        ''' </summary>
        Public Property OnGroundSinceUtc As Date?
    End Class

    ''' <summary>
    ''' Keyed by hex with case ignored, so "abc123" and "ABC123" are the same aircraft.
    ''' </summary>
    ReadOnly _entries As New Dictionary(Of String, RelayEntry)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Started by TryAdd and stopped whenever the last entry is removed, so it runs only while
    ''' something is being relayed.
    ''' </summary>
    ReadOnly _timer As New Timer()
    ''' <summary>
    ''' Read on every IsDue call, so an interval passed to ApplySettings takes effect on the next
    ''' tick.
    ''' </summary>
    Private _settings As New AdsbAprsRelaySettings()
    Private _isDisposed As Boolean

    Public Event ObjectReady(report As AdsbAprsObjectReport)
    Public Event StatusMessage(message As String, severity As EventSeverity)
    Public Event SelectionChanged()

    Public Shared ReadOnly Property LimitReachedText As String
        Get
            Return AdsbAprsRelaySettings.MaxAircraft & " aircraft are already being sent to APRS. Stop one first."
        End Get
    End Property

    Public Sub New()
        _timer.Interval = TickSeconds * 1000
        AddHandler _timer.Tick, AddressOf OnTimerTick
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _entries.Count
        End Get
    End Property

    Public Function Contains(hex As String) As Boolean
        Return hex IsNot Nothing AndAlso _entries.ContainsKey(hex)
    End Function

    Public Function GetSelectedHexes() As List(Of String)
        ' Returns a copy of the keys, so the caller may keep it while entries are added or
        ' removed.
        Return _entries.Keys.ToList()
    End Function

    Public Sub ApplySettings(settings As AdsbAprsRelaySettings)
        ' A null argument keeps the current settings instead of clearing them.
        If settings IsNot Nothing Then _settings = settings
    End Sub

    ''' <summary>
    ''' The reason an aircraft cannot be given to APRS, or Nothing when it can be.
    ''' Military aircraft are never sent to APRS.
    ''' </summary>
    Public Shared Function GetNotSendableReason(aircraft As AdsbAircraft) As String
        If aircraft Is Nothing Then Return "No aircraft."
        If aircraft.IsMilitary Then Return "Military aircraft are never sent to APRS."
        Return Nothing
    End Function

    ''' <summary>
    ''' Tries to start relaying an aircraft. The most ever is five, and more
    ''' are refused. refusal is set to the reason, and nothing changes
    ''' when the aircraft is refused.
    ''' </summary>
    Public Function TryAdd(aircraft As AdsbAircraft, ByRef refusal As String) As Boolean
        refusal = Nothing
        If _isDisposed Then
            refusal = "Sending aircraft to APRS is not available."
            Return False
        End If

        refusal = GetNotSendableReason(aircraft)
        If refusal IsNot Nothing Then Return False

        ' An aircraft that is already relayed counts as success and is left unchanged, keeping its
        ' name and timing.
        If _entries.ContainsKey(aircraft.Hex) Then Return True

        ' Checked only after the duplicate test, so re-adding one of five relayed aircraft is
        ' still accepted.
        If _entries.Count >= AdsbAprsRelaySettings.MaxAircraft Then
            refusal = LimitReachedText
            Return False
        End If

        ' The name is chosen before the entry is stored, so ChooseObjectName compares it only
        ' against the other aircraft.
        Dim entry As New RelayEntry With {
            .Aircraft = aircraft,
            .ObjectName = ChooseObjectName(aircraft)
        }
        _entries(aircraft.Hex) = entry

        If Not _timer.Enabled Then _timer.Start()

        RaiseEvent StatusMessage("Sending " & entry.ObjectName & " to APRS every " & FormatInterval(_settings.IntervalMinutes) & ".", EventSeverity.Info)
        RaiseEvent SelectionChanged()

        ' Leave the report for this aircraft ready straight away, so that it does not
        ' wait for the next time the timer happens to run.
        SendIfDue(entry, Date.UtcNow)
        Return True
    End Function

    ''' <summary>
    ''' Stops relaying an aircraft at once. Reason can be empty when it was only
    ''' deselected by hand. When a report for it has already gone out, a killed
    ''' report is handed on straight away as well; nothing waits.
    ''' </summary>
    Public Sub Remove(hex As String, reason As String)
        Dim entry As RelayEntry = Nothing
        ' A null or unknown hex does nothing and raises no events.
        If hex IsNot Nothing AndAlso _entries.TryGetValue(hex, entry) Then StopEntry(entry, reason)
    End Sub

    Public Sub RemoveAll(reason As String)
        ' The values are copied first because StopEntry removes from the dictionary being walked.
        For Each entry In _entries.Values.ToList()
            StopEntry(entry, reason)
        Next
    End Sub

    ''' <summary>
    ''' Receives another snapshot from the receiver, so that every relayed aircraft
    ''' has its data as up to date as the aircraft shown in the list.
    ''' </summary>
    Public Sub UpdateAircraft(snapshot As AdsbSnapshot)
        If _isDisposed OrElse snapshot Is Nothing OrElse _entries.Count = 0 Then Return

        ' Aircraft missing from the snapshot keep their last data. They are dropped later by the
        ' no-position check in GetStopReason.
        For Each aircraft In snapshot.ShownAircraft
            Dim entry As RelayEntry = Nothing
            ' Only data whose position is at least as new replaces the held data, so an older
            ' snapshot arriving late cannot move the object back in time.
            If _entries.TryGetValue(aircraft.Hex, entry) AndAlso aircraft.LastPositionUtc >= entry.Aircraft.LastPositionUtc Then
                entry.Aircraft = aircraft
            End If
        Next
    End Sub

    Private Sub OnTimerTick(sender As Object, e As EventArgs)
        If _isDisposed Then Return
        Try
            Dim now = Date.UtcNow

            ' First, drop any aircraft that can no longer be relayed.
            For Each entry In _entries.Values.ToList()
                ' GetStopReason also updates the entry's on-ground clock, so it has to run on
                ' every tick for every entry.
                Dim reason = GetStopReason(entry, now)
                If reason IsNot Nothing Then StopEntry(entry, reason)
            Next

            ' With nothing left to relay, the tick ends here and the timer stays stopped until
            ' TryAdd starts it again.
            If _entries.Count = 0 Then
                _timer.Stop()
                Return
            End If

            ' Next, send at most one aircraft: the one whose packet is most overdue.
            Dim oldest As RelayEntry = Nothing
            ' Entries never sent have a LastSentUtc of Date.MinValue, so they win over all others.
            ' For example, if two due entries were last sent at 12:00:00 and 12:01:30, the
            ' 12:00:00 one goes now and the other waits for a later tick.
            For Each entry In _entries.Values
                If IsDue(entry, now) AndAlso
                   (oldest Is Nothing OrElse entry.LastSentUtc < oldest.LastSentUtc) Then
                    oldest = entry
                End If
            Next

            If oldest IsNot Nothing Then SendIfDue(oldest, now)
        Catch ex As Exception
            ' Any failure inside a tick, including one in an event handler, is logged, and the
            ' timer keeps running.
            functions.Log("!!Error in AdsbAprsRelayService.OnTimerTick: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The reason an aircraft can no longer be relayed, or Nothing when it still can:
    ''' it has reported no position for five minutes, or it has been on the ground for five minutes.
    ''' </summary>
    Private Shared Function GetStopReason(entry As RelayEntry, nowUtc As Date) As String
        Dim aircraft = entry.Aircraft

        ' The position-age check comes first, so an aircraft that is both silent and on the ground
        ' is reported as silent.
        If aircraft.GetPositionAgeSeconds(nowUtc) > StopAfterNoPositionSeconds Then
            ' Integer division gives whole minutes, so 300 seconds reads as "5 minutes".
            Return "it has not reported a position for " & StopAfterNoPositionSeconds \ 60 & " minutes"
        End If

        ' The ground clock starts at the first tick that sees the aircraft on the ground, not at
        ' landing. An aircraft first seen on the ground at 10:00:00 is stopped on the first tick
        ' at or after 10:05:00.
        If aircraft.IsOnGround Then
            If entry.OnGroundSinceUtc Is Nothing Then entry.OnGroundSinceUtc = nowUtc
            If (nowUtc - entry.OnGroundSinceUtc.Value).TotalSeconds >= StopAfterOnGroundSeconds Then
                Return "it has been on the ground for " & StopAfterOnGroundSeconds \ 60 & " minutes"
            End If
        Else
            ' Any tick that sees the aircraft airborne resets the ground clock, so a brief ground
            ' report followed by flight starts the five minutes over.
            entry.OnGroundSinceUtc = Nothing
        End If

        Return Nothing
    End Function

    Private Function IsDue(entry As RelayEntry, nowUtc As Date) As Boolean
        Dim aircraft = entry.Aircraft
        ' An aircraft on the ground is never sent, but it stays selected until GetStopReason drops
        ' it.
        If aircraft.IsOnGround Then Return False

        ' Do not send a stale position.
        If aircraft.GetPositionAgeSeconds(nowUtc) > FreshPositionSeconds Then Return False

        ' Do not send this aircraft twice for the same position just because its timer has sounded.
        If aircraft.LastPositionUtc <= entry.LastSentPositionUtc Then Return False

        ' The first report needs only a fresh, new airborne position, not a full interval.
        If entry.LastSentUtc = Date.MinValue Then Return True

        ' Example: with a 2-minute interval and a send at 12:00:05, the next report goes on the
        ' first tick at or after 12:02:05, and only if a newer position has arrived.
        Return nowUtc - entry.LastSentUtc >= _settings.Interval
    End Function

    Private Sub SendIfDue(entry As RelayEntry, nowUtc As Date)
        If Not IsDue(entry, nowUtc) Then Return

        ' Both times are stored before the event is raised, so anything the handler triggers
        ' already sees this aircraft as sent.
        entry.LastSentUtc = nowUtc
        entry.LastSentPositionUtc = entry.Aircraft.LastPositionUtc

        ' Reports leave only through ObjectReady. The entry counts as sent whether or not a
        ' handler is attached.
        RaiseEvent ObjectReady(New AdsbAprsObjectReport(entry.Aircraft, entry.ObjectName, BuildInfoField(entry, LiveStatus), False, String.Empty))
    End Sub

    Private Sub StopEntry(entry As RelayEntry, reason As String)
        ' Removal comes first, so Count and GetSelectedHexes already exclude this aircraft when
        ' the events below are raised.
        _entries.Remove(entry.Aircraft.Hex)
        If _entries.Count = 0 Then _timer.Stop()

        ' An object that was never sent needs no killed report.
        If entry.LastSentUtc <> Date.MinValue Then
            ' The killed report keeps the object name and is built from the aircraft data held
            ' now, which can be newer than what was last sent.
            RaiseEvent ObjectReady(New AdsbAprsObjectReport(entry.Aircraft, entry.ObjectName, BuildInfoField(entry, KilledStatus), True, reason))
        End If

        ' An empty reason gives "Stopped sending N123AB to APRS."; a non-empty reason is added
        ' after ": " before the period.
        RaiseEvent StatusMessage("Stopped sending " & entry.ObjectName & " to APRS" & If(String.IsNullOrEmpty(reason), String.Empty, ": " & reason) & ".", EventSeverity.Info)
        RaiseEvent SelectionChanged()
    End Sub

    ''' <summary>
    ''' Tries the callsign, then the registration, then the hex under which the aircraft is known,
    ''' and takes the first one that is not already the name of another object here;
    ''' when none is free, it falls back to the hex.
    ''' </summary>
    Private Function ChooseObjectName(aircraft As AdsbAircraft) As String
        ' Names from MakeObjectName are already in capitals, so an ordinal comparison is enough.
        Dim taken As New HashSet(Of String)(_entries.Values.Select(Function(entry) entry.ObjectName), StringComparer.Ordinal)

        For Each candidate In {aircraft.Callsign, aircraft.Registration, aircraft.Hex}
            Dim name = MakeObjectName(candidate)
            ' An empty result, such as from a blank callsign, is skipped rather than used.
            If name.Length > 0 AndAlso Not taken.Contains(name) Then Return name
        Next

        Return MakeObjectName(aircraft.Hex)
    End Function

    ''' <summary>
    ''' An APRS object name has at most 9 characters; only capital letters, digits
    ''' and hyphens are kept. It is made to fit here.
    ''' </summary>
    Friend Shared Function MakeObjectName(text As String) As String
        Dim name As New StringBuilder()
        ' Text is raised to capitals first, so lower-case letters are kept. For example, "abc
        ' 12345678" gives "ABC123456": the space is dropped and nothing past nine characters is
        ' kept.
        For Each c In (If(text, String.Empty)).ToUpperInvariant()
            ' Only ASCII A to Z, digits and "-" pass, so accented letters are dropped even after
            ' being raised to capitals.
            If (c >= "A"c AndAlso c <= "Z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "-"c Then
                If name.Length < ObjectNameLength Then name.Append(c)
            End If
        Next
        Return name.ToString()
    End Function

    ''' <summary>
    ''' The APRS symbol code for the kind of aircraft, always in the primary "/" table,
    ''' with its own symbols for helicopters and balloons.
    ''' </summary>
    Friend Shared Function GetSymbolCode(iconClass As AdsbIconClass) As String
        ' Every icon class not listed here falls to the Case Else symbol.
        Select Case iconClass
            Case AdsbIconClass.Airliner, AdsbIconClass.Heavy, AdsbIconClass.HighPerformance
                Return "^"
            Case AdsbIconClass.Helicopter
                Return "X"
            Case AdsbIconClass.Balloon
                Return "O"
            Case Else
                Return "'"
        End Select
    End Function

    Private Function BuildInfoField(entry As RelayEntry, status As String) As String
        Dim aircraft = entry.Aircraft
        ' The report carries the time of the position, not the time it is sent.
        Dim timestamp As Date = aircraft.LastPositionUtc

        ' Day, hour and minute, two digits each, then "z"; for example the 3rd at 07:05 gives
        ' "030705z".
        Dim dhm = timestamp.Day.ToString("00") & timestamp.Hour.ToString("00") & timestamp.Minute.ToString("00") & "z"
        ' Any comma in the converted coordinate text is turned into a period.
        Dim latitude = functions.convertDegreesToLORAN(aircraft.Latitude, 0).Replace(",", ".")
        Dim longitude = functions.convertDegreesToLORAN(aircraft.Longitude, 1).Replace(",", ".")
        Dim symbol = GetSymbolCode(AdsbIconLibrary.Classify(aircraft))

        ' The name is padded with spaces to nine characters, so the status character always sits
        ' at the same place in the field.
        Return ";" & entry.ObjectName.PadRight(ObjectNameLength) & status &
               dhm & latitude & PrimarySymbolTable & longitude & symbol &
               BuildComment(aircraft)
    End Function

    ''' <summary>
    ''' The comment at the end of the information field: the course and speed,
    ''' then the altitude, and then where the data was collected.
    ''' Course and speed are left out unless both are known.
    ''' </summary>
    Friend Shared Function BuildComment(aircraft As AdsbAircraft) As String
        Dim comment As New StringBuilder()

        If aircraft.TrackDegrees IsNot Nothing AndAlso aircraft.GroundSpeedKnots IsNot Nothing Then
            ' CInt rounds to the nearest whole number, so a track of 359.6 becomes 360 and then 0
            ' after Mod; the next line writes it as 360.
            Dim course = CInt(aircraft.TrackDegrees.Value) Mod 360
            If course = 0 Then course = 360
            ' Speed is clamped to 0 to 999 so it always fits three digits; for example, 1200 knots
            ' is written as 999.
            Dim speed = Math.Min(999, Math.Max(0, CInt(aircraft.GroundSpeedKnots.Value)))
            comment.Append(course.ToString("000")).Append("/").Append(speed.ToString("000"))
        End If

        If aircraft.AltitudeFeet IsNot Nothing Then
            ' Clamped so the value fits six characters: 35000 gives "035000" and -150 gives
            ' "-00150".
            Dim feet As Integer = Math.Min(999999, Math.Max(-99999, aircraft.AltitudeFeet.Value))
            comment.Append("/A=").Append(If(feet < 0, "-" & Math.Abs(feet).ToString("00000"), feet.ToString("000000")))
        End If

        ' The source is always added, so the comment is never empty. TrimStart removes the leading
        ' space when no course or altitude comes before it.
        comment.Append(" ADSB ").Append(If(aircraft.IsFromLocalReceiver, "local RX", aircraft.SourceName))

        Dim text = comment.ToString().TrimStart()
        If text.Length <= MaxCommentLength Then Return text
        ' Anything past 43 characters is cut, which can shorten a long source name.
        Return text.Substring(0, MaxCommentLength)
    End Function

    Private Shared Function FormatInterval(minutes As Integer) As String
        ' Gives "every minute" for 1 and, for example, "every 5 minutes" in the TryAdd status
        ' message.
        If minutes = 1 Then Return "minute"
        Return minutes & " minutes"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _isDisposed Then Return
        ' Set first, so a tick already queued or a later TryAdd or UpdateAircraft call does
        ' nothing.
        _isDisposed = True
        _timer.Stop()
        RemoveHandler _timer.Tick, AddressOf OnTimerTick
        _timer.Dispose()
        ' Entries are cleared without calling StopEntry, so no events are raised here.
        _entries.Clear()
    End Sub
End Class
