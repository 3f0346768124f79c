Imports System.Threading

''' <summary>
''' Watches airborne aircraft on a configurable timer and publishes which aircraft
''' are currently shown on the map. Several sources can be polled and combined.
''' </summary>
''' <remarks>
''' Work is split across small per-source timers. A slow or stuck source never
''' delays a quick one: each source keeps its own polling timer, and every timer
''' callback returns straight away if the previous run is still going, so a hung
''' source never piles up work.
''' <para>A second timer publishes a snapshot for the map at a fixed rate, so the
''' map updates smoothly even when a source is polling slowly.</para>
''' <para>All state is guarded by a lock. The snapshot-ready event is raised on a
''' background thread, in ascending generated-time order, with at most one
''' publish running at a time, so subscribers never need to compare snapshots.</para>
''' </remarks>
Public NotInheritable Class AdsbService
    Implements IDisposable

    ''' <summary>
    ''' Raised from PublishSnapshot while _publishLock is held but _lock is not, on a timer
    ''' thread or on whichever thread called ApplySettings.
    ''' </summary>
    Public Event SnapshotReady(snapshot As AdsbSnapshot)

    ''' <summary>
    ''' Raised only after _lock has been released, so a handler may call back into this service
    ''' without deadlocking.
    ''' </summary>
    Public Event StatusMessage(message As String, severity As EventSeverity)

    ''' <summary>Fixed tick interval in milliseconds for all timers.</summary>
    Private Const TickIntervalMs As Integer = 1000

    ''' <summary>Seconds after which an aircraft whose last known position has
    ''' gone silent is removed from the store and is no longer shown.</summary>
    Private Const RemoveAfterSeconds As Double = 180.0

    ''' <summary>Maximum age of the shared snapshot publish, in seconds.</summary>
    Private Const AgeingSnapshotSeconds As Double = 5.0

    ''' <summary>Padding factor applied to the viewport radius so aircraft just
    ''' beyond the visible circle start being tracked before they come into view.</summary>
    Private Const RadiusPaddingFactor As Double = 1.1

    ''' <summary>Pause in milliseconds between successive API calls within a single
    ''' fetch. The goal is to spread many small requests over time rather than fire
    ''' them together, but without adding minutes to each user-visible refresh.</summary>
    Private Const PauseBetweenQueriesMs As Integer = 1100

    ' Shared state, all guarded by _lock.
    Private ReadOnly _lock As New Object()
    ''' <summary>
    ''' Always taken before _lock and never the other way round. PublishSnapshot is the only
    ''' place that takes both.
    ''' </summary>
    Private ReadOnly _publishLock As New Object()

    ''' <summary>
    ''' One entry per aircraft hex across all sources. Keys use ordinal comparison, so hexes
    ''' that differ only in letter case are kept as separate aircraft.
    ''' </summary>
    Private ReadOnly _store As New Dictionary(Of String, AdsbAircraft)(StringComparer.Ordinal)
    ''' <summary>
    ''' ApplySettings replaces the whole list. CheckForStuckSources swaps single entries in
    ''' place. Readers outside the lock work on a copy or on one captured state object.
    ''' </summary>
    Private _states As New List(Of SourceState)
    Private _settings As New AdsbSettings()

    Private ReadOnly _trackedHexes As New HashSet(Of String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Always replaced with a new list and never changed in place, so FetchFromSource can keep
    ''' using the reference it captured after it leaves the lock.
    ''' </summary>
    Private _areaScopes As IReadOnlyList(Of AdsbAreaScope) = New List(Of AdsbAreaScope)()
    ''' <summary>
    ''' Hexes of the emergencies seen in the last snapshot. BuildSnapshot reassigns it every
    ''' time, so an aircraft that leaves the emergency list and comes back is announced again.
    ''' </summary>
    Private _alertedEmergencies As New HashSet(Of String)(StringComparer.Ordinal)
    Private ReadOnly _pinnedHexes As New HashSet(Of String)(StringComparer.Ordinal)
    Private ReadOnly _mutedHexes As New HashSet(Of String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Nothing until SetViewport is called. While it is Nothing, no viewport query is built,
    ''' and BuildSnapshot treats every stored aircraft as being in view.
    ''' </summary>
    Private _viewport As AdsbViewport
    Private _publishTimer As Timer
    Private _isRunning As Boolean
    Private _isDisposed As Boolean
    ''' <summary>
    ''' Set by every change that could alter the next snapshot. A non-forced publish skips the
    ''' rebuild while this flag is clear and the last publish is under five seconds old.
    ''' </summary>
    Private _isDirty As Boolean
    Private _lastPublishUtc As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Builds new source states from the settings and retires the old ones. The store is kept,
    ''' so aircraft already heard stay on the map. The new states start with zero counts and no
    ''' last success.
    ''' </summary>
    Public Sub ApplySettings(settings As AdsbSettings)
        If settings Is Nothing Then Throw New ArgumentNullException("settings")

        Dim oldStates As List(Of SourceState)
        SyncLock _lock
            If _isDisposed Then Return
            _settings = settings
            oldStates = _states
            _states = BuildStates(settings)
            _isDirty = True
        End SyncLock

        ' Runs outside the lock. Marking the old states cancelled makes any fetch still in
        ' flight throw away its results instead of merging them.
        StopStates(oldStates)
        If _isRunning Then StartStates()

        PublishSnapshot(isForced:=True)
    End Sub

    ''' <summary>
    ''' Only aircraft already in the store can be shown. The change appears at the next publish
    ''' tick through the dirty flag, not straight away.
    ''' </summary>
    Public Sub SetTrackedHexes(hexes As IEnumerable(Of String))
        SyncLock _lock
            _trackedHexes.Clear()
            If hexes IsNot Nothing Then
                For Each hex As String In hexes
                    _trackedHexes.Add(hex)
                Next
            End If
            _isDirty = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the circled areas and brings each source's next poll forward, so
    ''' the new areas are fetched without waiting for the regular interval.
    ''' </summary>
    Public Sub SetAreaScopes(scopes As IEnumerable(Of AdsbAreaScope))
        SyncLock _lock
            _areaScopes = If(scopes IsNot Nothing, New List(Of AdsbAreaScope)(scopes), New List(Of AdsbAreaScope)())
            _isDirty = True
        End SyncLock

        ' Runs after the lock is released because RefreshNow takes the same lock itself.
        RefreshNow()
    End Sub

    ''' <summary>
    ''' Replaces the pinned hexes. Pinned aircraft in the store are always shown,
    ''' like tracked ones, whatever the display limit.
    ''' </summary>
    Public Sub SetPinnedHexes(hexes As IEnumerable(Of String))
        SyncLock _lock
            ReplaceSet(_pinnedHexes, hexes)
            _isDirty = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the muted hexes. Muted aircraft are left out of the area matches
    ''' and the emergency alerts.
    ''' </summary>
    Public Sub SetMutedHexes(hexes As IEnumerable(Of String))
        SyncLock _lock
            ReplaceSet(_mutedHexes, hexes)
            _isDirty = True
        End SyncLock
    End Sub

    Private Shared Sub ReplaceSet(target As HashSet(Of String), hexes As IEnumerable(Of String))
        target.Clear()
        If hexes IsNot Nothing Then
            For Each hex As String In hexes
                target.Add(hex)
            Next
        End If
    End Sub

    ''' <summary>One short line per source describing its request activity
    ''' since the app started, for the diagnostic log.</summary>
    Public Function GetSourceSummaries() As List(Of String)
        ' Example line: "X: 12 requests, 2 failed, last data 8 s ago (not responding)". A
        ' source that has never succeeded reports "no data yet" instead of an age.
        Dim lines As New List(Of String)()
        Dim now As DateTime = DateTime.UtcNow

        SyncLock _lock
            For Each state As SourceState In _states
                Dim line As String = state.Source.Name & ": " & state.RequestCount &
                    If(state.RequestCount = 1, " request", " requests")
                If state.FailureCount > 0 Then
                    line &= ", " & state.FailureCount & " failed"
                End If
                If state.LastSuccessUtc = DateTime.MinValue Then
                    line &= ", no data yet"
                Else
                    line &= ", last data " & CInt((now - state.LastSuccessUtc).TotalSeconds) & " s ago"
                End If
                If state.IsFailing Then line &= " (not responding)"
                lines.Add(line)
            Next
        End SyncLock

        Return lines
    End Function

    ''' <summary>
    ''' Does not bring any poll forward. The new view is used by each source's next regular
    ''' poll, and at the next publish tick for filtering.
    ''' </summary>
    Public Sub SetViewport(viewport As AdsbViewport)
        SyncLock _lock
            _viewport = viewport
            _isDirty = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Source timers fire at once (due time 0), while the publish timer first ticks after one
    ''' interval.
    ''' </summary>
    Public Sub StartPolling()
        SyncLock _lock
            If _isDisposed OrElse _isRunning Then Return
            _isRunning = True
            For Each state As SourceState In _states
                state.IsCancelled = False
            Next
        End SyncLock

        StartStates()
        _publishTimer = New Timer(AddressOf OnPublishTick, Nothing, TickIntervalMs, TickIntervalMs)
    End Sub

    Public Sub StopPolling()
        Dim oldStates As List(Of SourceState)
        Dim timer As Timer
        SyncLock _lock
            If Not _isRunning Then Return
            _isRunning = False
            oldStates = _states
            timer = _publishTimer
            _publishTimer = Nothing
            ' Clearing the store and the alerted set means a later StartPolling begins empty
            ' and announces any current emergencies again.
            _store.Clear()

            _alertedEmergencies.Clear()
        End SyncLock

        If timer IsNot Nothing Then timer.Dispose()
        StopStates(oldStates)
    End Sub

    ''' <summary>
    ''' Only moves NextDueUtc earlier, never later. Example: last poll at t=0, minimum interval
    ''' 10 s, next due at t=60 gives a new due time of t=10. A source that has never polled has
    ''' a MinValue last poll, so its due time becomes that, which means it is due now.
    ''' </summary>
    Public Sub RefreshNow()
        SyncLock _lock
            For Each state As SourceState In _states
                Dim earliestDue As DateTime = state.LastPollUtc.AddSeconds(state.Source.MinimumIntervalSeconds)
                If earliestDue < state.NextDueUtc Then state.NextDueUtc = earliestDue
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' The newest success across all sources, or MinValue if none has succeeded yet.
    ''' </summary>
    Public ReadOnly Property LastSuccessUtc As DateTime
        Get
            SyncLock _lock
                Dim latest As DateTime = DateTime.MinValue
                For Each state As SourceState In _states
                    If state.LastSuccessUtc > latest Then latest = state.LastSuccessUtc
                Next
                Return latest
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The flag is set first so that timer callbacks and later calls stop early. StopPolling
    ''' returns at once if polling was never started.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _lock
            If _isDisposed Then Return
            _isDisposed = True
        End SyncLock

        StopPolling()
    End Sub

    Private NotInheritable Class SourceState
        Public Source As IAdsbSource
        ''' <summary>
        ''' Wait after a success, and the base of the failure backoff in OnFetchFailed.
        ''' </summary>
        Public IntervalSeconds As Integer
        ''' <summary>
        ''' MinValue means the source is due on its next tick.
        ''' </summary>
        Public NextDueUtc As DateTime = DateTime.MinValue
        Public LastPollUtc As DateTime = DateTime.MinValue
        ''' <summary>
        ''' Reset to zero by a success. It drives the backoff exponent, and its first step
        ''' records FirstFailureUtc.
        ''' </summary>
        Public ConsecutiveFailures As Integer
        Public IsFailing As Boolean
        ''' <summary>
        ''' Set once per run of failures, so the user gets one warning per outage and one
        ''' recovery message when it ends.
        ''' </summary>
        Public IsFailureReported As Boolean
        Public IsNoticeReported As Boolean

        Public LastSuccessUtc As DateTime = DateTime.MinValue
        Public RequestCount As Integer
        Public FailureCount As Integer

        ' Timer-driven scheduling state.
        Public IsCancelled As Boolean
        ''' <summary>
        ''' An Integer rather than a Boolean because Interlocked.CompareExchange works on
        ''' Integer. 1 means a callback holds the source.
        ''' </summary>
        Public IsBusy As Integer
        ''' <summary>
        ''' Set only when a fetch really starts, so CheckForStuckSources measures how long the
        ''' fetch has run, not how long the state has existed.
        ''' </summary>
        Public BusyStartUtc As DateTime = DateTime.MinValue

        Public FirstFailureUtc As DateTime = DateTime.MinValue
        ''' <summary>
        ''' These defaults are overwritten by BuildStates: 25 s and 30 s for a local source, 150
        ''' s and 120 s for online ones.
        ''' </summary>
        Public StuckAfterSeconds As Integer = 150
        Public MaxBackoffSeconds As Integer = 120
        Public PollTimer As Timer
    End Class

    Private Shared Function BuildStates(settings As AdsbSettings) As List(Of SourceState)
        Dim states As New List(Of SourceState)()
        ' The local receiver is added only when it is enabled and its URL is non-empty, and it
        ' is always placed first in the list.
        If settings.IsUsingLocalReceiver AndAlso settings.LocalReceiverUrl.Length > 0 Then
            states.Add(New SourceState() With {
                .Source = New LocalReceiverSource(settings.LocalReceiverUrl, settings.IsUsing978),
                .IntervalSeconds = settings.LocalRefreshSeconds
            })
        End If

        If settings.IsUsingAdsbLol Then
            Dim source As New AdsbLolSource()
            states.Add(New SourceState() With {
                .Source = source,
                .IntervalSeconds = Math.Max(source.MinimumIntervalSeconds, settings.OnlineRefreshSeconds)
            })
        End If

        If settings.IsUsingAdsbFi Then
            Dim source As New AdsbFiSource()
            states.Add(New SourceState() With {
                .Source = source,
                .IntervalSeconds = Math.Max(source.MinimumIntervalSeconds, settings.OnlineRefreshSeconds)
            })
        End If

        For Each state As SourceState In states
            state.StuckAfterSeconds = If(state.Source.IsLocal, 25, 150)
            state.MaxBackoffSeconds = If(state.Source.IsLocal, 30, 120)
        Next

        Return states
    End Function

    Private Sub StartStates()
        Dim snapshot As List(Of SourceState)
        SyncLock _lock
            ' Copies the list under the lock and creates timers outside it. States that
            ' already have a timer are skipped, so a repeat call only starts timers for new or
            ' replacement states.
            snapshot = New List(Of SourceState)(_states)
        End SyncLock

        For Each state As SourceState In snapshot
            If state.PollTimer Is Nothing Then
                state.PollTimer = New Timer(AddressOf OnSourceTick, state, 0, TickIntervalMs)
            End If
        Next
    End Sub

    Private Shared Sub StopStates(states As List(Of SourceState))
        If states Is Nothing Then Return
        For Each state As SourceState In states
            ' Cancelled before the timer is disposed. Disposing a Timer does not wait for a
            ' callback that is already running, and that callback checks this flag.
            state.IsCancelled = True
            If state.PollTimer IsNot Nothing Then
                state.PollTimer.Dispose()
            End If
            state.PollTimer = Nothing
        Next
    End Sub

    ''' <summary>Timer callback that runs a fetch for one source.</summary>
    Private Sub OnSourceTick(stateObject As Object)
        Dim state As SourceState = CType(stateObject, SourceState)
        ' Reads made without taking _lock. The busy flag below is what stops two ticks of the
        ' same source from fetching together.
        If _isDisposed OrElse state.IsCancelled Then Return

        If Interlocked.CompareExchange(state.IsBusy, 1, 0) <> 0 Then Return

        Try
            Dim now As DateTime = DateTime.UtcNow
            ' Returning inside Try still runs Finally, which releases the busy flag and clears
            ' BusyStartUtc.
            If now < state.NextDueUtc Then Return
            state.BusyStartUtc = now
            FetchFromSource(state, now)
        Catch ex As Exception
            functions.Log("AdsbService.OnSourceTick: unexpected error: " & ex.Message)
        Finally
            state.BusyStartUtc = DateTime.MinValue
            Interlocked.Exchange(state.IsBusy, 0)
        End Try
    End Sub

    Private Sub FetchFromSource(state As SourceState, nowUtc As DateTime)
        Dim settings As AdsbSettings
        Dim viewport As AdsbViewport
        Dim scopes As IReadOnlyList(Of AdsbAreaScope)
        ' Takes one consistent set of settings, viewport and areas for the whole fetch, so
        ' changes made while requests are running apply only from the next poll.
        SyncLock _lock
            settings = _settings
            viewport = _viewport
            scopes = _areaScopes
            state.LastPollUtc = nowUtc
        End SyncLock

        Dim queries As List(Of AdsbQuery) = BuildQueries(state.Source, settings, viewport, scopes)

        Try
            Dim combined As New AdsbFetchResult()
            For i As Integer = 0 To queries.Count - 1
                ' Requests to one source go out one after another. With three queries the
                ' fetch spends at least 2.2 s just pausing. When several results carry a
                ' notice, the last non-empty one is kept.
                If i > 0 Then Thread.Sleep(PauseBetweenQueriesMs)
                Dim result As AdsbFetchResult = state.Source.GetAircraft(queries(i))
                combined.Aircraft.AddRange(result.Aircraft)
                combined.RequestCount += result.RequestCount
                If result.Notice.Length > 0 Then combined.Notice = result.Notice
                ' A cancelled fetch returns here without merging, counting or publishing,
                ' because the Return inside Try skips the publish at the end.
                If state.IsCancelled Then Return
            Next

            SyncLock _lock
                state.RequestCount += combined.RequestCount
            End SyncLock
            ' Merging happens only after every query has succeeded. If any query throws, the
            ' aircraft from the earlier queries in the same fetch are dropped.
            MergeIntoStore(combined.Aircraft)
            OnFetchSucceeded(state, combined, nowUtc)
        Catch ex As Exception
            If state.IsCancelled Then Return

            SyncLock _lock
                ' A failed fetch adds exactly one request to the count, however many of its
                ' queries ran before the failure.
                state.RequestCount += 1
            End SyncLock

            OnFetchFailed(state, ex, nowUtc)
        End Try

        ' Forced after both success and failure, so a change in source status reaches the map
        ' without waiting for the publish timer.
        PublishSnapshot(isForced:=True)
    End Sub

    Private Shared Function BuildQueries(source As IAdsbSource, settings As AdsbSettings,
                                         viewport As AdsbViewport, scopes As IReadOnlyList(Of AdsbAreaScope)) As List(Of AdsbQuery)
        Dim queries As New List(Of AdsbQuery)()
        ' The local receiver is always asked for everything it hears, as a single query with
        ' no area or squawk filter.
        If source.IsLocal Then
            queries.Add(New AdsbQuery())
            Return queries
        End If

        Dim profile As AdsbFilterProfile = settings.GlobalProfile
        ' With no circled areas and a squawk-only global profile, one query by code replaces
        ' all area queries. The emergency codes are added without duplicates when emergency
        ' alerts are on.
        If scopes.Count = 0 AndAlso profile.IsSquawkOnly Then
            Dim squawks As New List(Of String)(profile.IncludeSquawks)
            If settings.IsAlertingOnEmergency Then
                For Each code As String In AdsbAircraft.EmergencySquawks
                    If Not squawks.Contains(code) Then squawks.Add(code)
                Next
            End If
            queries.Add(New AdsbQuery() With {.SquawkCodes = squawks})
            Return queries
        End If

        ' One query per circled area, with its radius cut down to what this source accepts.
        For Each scope As AdsbAreaScope In scopes
            queries.Add(New AdsbQuery() With {
                .CenterLatitude = scope.Latitude,
                .CenterLongitude = scope.Longitude,
                .RadiusNauticalMiles = Math.Min(source.MaxRadiusNauticalMiles, scope.RadiusNauticalMiles)
            })
        Next

        If scopes.Count = 0 OrElse settings.IsAlsoShowingMapView Then
            If viewport IsNot Nothing Then
                ' Padded by 10 %. A 200 nm view becomes 220 nm. That query is sent to a source
                ' whose maximum is 250 nm, and left out for one whose maximum is 200 nm.
                ' BuildSnapshot reports the same case as ViewTooWide.
                Dim radius As Double = viewport.RadiusNauticalMiles * RadiusPaddingFactor
                If radius <= source.MaxRadiusNauticalMiles Then
                    queries.Add(New AdsbQuery() With {
                        .CenterLatitude = viewport.CenterLatitude,
                        .CenterLongitude = viewport.CenterLongitude,
                        .RadiusNauticalMiles = radius
                    })
                End If
            End If
        End If

        ' The list can be empty, for example with no areas and no viewport yet. The fetch then
        ' still counts as a success that returned no aircraft.
        Return queries
    End Function

    Private Sub MergeIntoStore(aircraftList As List(Of AdsbAircraft))
        SyncLock _lock
            For Each incoming As AdsbAircraft In aircraftList
                Dim existing As AdsbAircraft = Nothing
                ' The same aircraft from several sources, or twice in one batch, collapses
                ' into one entry built by AdsbAircraft.Merge.
                If _store.TryGetValue(incoming.Hex, existing) Then
                    _store(incoming.Hex) = AdsbAircraft.Merge(existing, incoming)
                Else
                    _store(incoming.Hex) = incoming
                End If
            Next

            _isDirty = True
        End SyncLock
    End Sub

    Private Sub OnFetchSucceeded(state As SourceState, result As AdsbFetchResult, nowUtc As DateTime)
        Dim recoveryMessage As String = Nothing
        Dim noticeMessage As String = Nothing

        SyncLock _lock
            ' The recovery text is built inside the lock and raised after it. The outage
            ' length runs from the first failure to the start of this successful fetch.
            If state.IsFailureReported Then
                recoveryMessage = state.Source.Name & " aircraft data is working again" &
                    If(state.FirstFailureUtc <> DateTime.MinValue,
                       " (it was unavailable for " & FormatDuration(nowUtc - state.FirstFailureUtc) & ")",
                       String.Empty) & "."
            End If

            state.FirstFailureUtc = DateTime.MinValue
            state.IsFailureReported = False
            state.IsFailing = False
            state.ConsecutiveFailures = 0
            state.LastSuccessUtc = nowUtc
            ' Counted from when the fetch started, not when it finished. A 10 s interval and a
            ' 3 s fetch give the next poll 7 s after this one completes.
            state.NextDueUtc = nowUtc.AddSeconds(state.IntervalSeconds)

            ' A notice is announced once. It is announced again only after a fetch without a
            ' notice has cleared the flag.
            If result.Notice.Length > 0 Then
                If Not state.IsNoticeReported Then noticeMessage = result.Notice
                state.IsNoticeReported = True
            Else
                state.IsNoticeReported = False
            End If
        End SyncLock

        If recoveryMessage IsNot Nothing Then RaiseEvent StatusMessage(recoveryMessage, EventSeverity.Info)
        If noticeMessage IsNot Nothing Then RaiseEvent StatusMessage(noticeMessage, EventSeverity.Warning)
    End Sub

    Private Sub OnFetchFailed(state As SourceState, ex As Exception, nowUtc As DateTime)
        Dim warning As String = Nothing
        SyncLock _lock
            state.ConsecutiveFailures += 1
            state.FailureCount += 1
            state.IsFailing = True
            If state.ConsecutiveFailures = 1 Then state.FirstFailureUtc = nowUtc

            ' The exponent is capped at 6 and the wait at MaxBackoffSeconds. With a 10 s
            ' interval and a 120 s cap, failures 1, 2 and 3 wait 20, 40 and 80 s, and every
            ' later failure waits 120 s. A 2 s local interval with a 30 s cap gives 4, 8, 16,
            ' then 30.
            Dim backoff As Double = Math.Min(state.MaxBackoffSeconds, state.IntervalSeconds * Math.Pow(2, Math.Min(state.ConsecutiveFailures, 6)))
            state.NextDueUtc = nowUtc.AddSeconds(backoff)

            ' Only the first failure of a run produces a user warning. Every failure is still
            ' written to the log below.
            If Not state.IsFailureReported Then
                state.IsFailureReported = True

                warning = "Aircraft data from " & state.Source.Name & " failed: " & ex.Message & ". PinPoint APRS will keep trying automatically."
                Dim httpEx As AdsbHttpException = TryCast(ex, AdsbHttpException)
                If httpEx IsNot Nothing Then
                    If httpEx.StatusCode = 401 OrElse httpEx.StatusCode = 403 Then
                        warning &= " (The service did not accept the request. If it needs a key, check the key and access type in Tools > Options > ADS-B.)"
                    ElseIf httpEx.StatusCode = 429 Then
                        warning &= " (Too many requests: the service is limiting you, or your plan's allowance is used up. PinPoint is slowing down.)"
                    End If
                End If
            End If
        End SyncLock

        functions.Log("AdsbService: " & state.Source.Name & " failed (" & state.ConsecutiveFailures & " in a row): " & ex.Message)
        If warning IsNot Nothing Then RaiseEvent StatusMessage(warning, EventSeverity.Warning)
    End Sub

    Private Sub CheckForStuckSources()
        Dim now As DateTime = DateTime.UtcNow
        Dim warnings As New List(Of String)()
        Dim restartNeeded As Boolean = False
        Dim staleStates As New List(Of SourceState)()

        SyncLock _lock
            If _isDisposed Then Return
            For i As Integer = 0 To _states.Count - 1
                Dim old As SourceState = _states(i)
                ' Only sources whose fetch is running right now are checked. Cancelled states
                ' belong to an earlier list or replacement and are ignored.
                If old.IsCancelled OrElse old.BusyStartUtc = DateTime.MinValue Then Continue For

                Dim runSeconds As Double = (now - old.BusyStartUtc).TotalSeconds
                If runSeconds <= old.StuckAfterSeconds Then Continue For

                ' The hung state cannot be stopped, so a fresh state takes its slot. When the
                ' hung call finally returns, the old state is cancelled and its results are
                ' discarded.
                Dim replacement As SourceState = ReplaceStuckState(old, now)
                _states(i) = replacement
                staleStates.Add(old)
                restartNeeded = True

                ' No warning is given when this outage was already reported, for example when
                ' the source was failing before it hung.
                If Not old.IsFailureReported Then
                    warnings.Add("Aircraft data from " & old.Source.Name & " stopped responding (no answer for " & CInt(runSeconds) & " seconds). PinPoint APRS is reconnecting automatically.")
                End If
            Next
        End SyncLock

        If restartNeeded Then
            StopStates(staleStates)
            ' Only the replacement lacks a timer, so only it gets one. Its due time is now, so
            ' it polls on its first tick.
            StartStates()

            For Each warning As String In warnings
                RaiseEvent StatusMessage(warning, EventSeverity.Warning)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The hang counts as one more failure. The outage start keeps an earlier failure time, or
    ''' else uses the time the hung fetch began, so the recovery message covers the whole gap.
    ''' IsFailureReported is set, so the next success announces recovery.
    ''' </summary>
    Private Shared Function ReplaceStuckState(stuck As SourceState, nowUtc As DateTime) As SourceState
        Return New SourceState() With {
            .Source = stuck.Source,
            .IntervalSeconds = stuck.IntervalSeconds,
            .StuckAfterSeconds = stuck.StuckAfterSeconds,
            .MaxBackoffSeconds = stuck.MaxBackoffSeconds,
            .ConsecutiveFailures = stuck.ConsecutiveFailures + 1,
            .FailureCount = stuck.FailureCount + 1,
            .RequestCount = stuck.RequestCount,
            .LastSuccessUtc = stuck.LastSuccessUtc,
            .IsFailing = True,
            .IsFailureReported = True,
            .FirstFailureUtc = If(stuck.FirstFailureUtc <> DateTime.MinValue, stuck.FirstFailureUtc, stuck.BusyStartUtc),
            .NextDueUtc = nowUtc
        }
    End Function

    ''' <summary>
    ''' Examples: 45 s gives "45 seconds", 125 s gives "2 minutes", 100 minutes gives "2 hours".
    ''' Math.Round uses round-half-to-even, so 2.5 minutes gives "2 minutes".
    ''' </summary>
    Private Shared Function FormatDuration(duration As TimeSpan) As String
        If duration.TotalSeconds < 90 Then
            Return CInt(Math.Max(1, Math.Round(duration.TotalSeconds))) & " seconds"
        ElseIf duration.TotalMinutes < 90 Then
            Return CInt(Math.Round(duration.TotalMinutes)) & " minutes"
        Else
            Return CInt(Math.Round(duration.TotalHours)) & " hours"
        End If
    End Function

    Private Sub OnPublishTick(state As Object)
        If _isDisposed Then Return
        Try
            ' The stuck check runs before publishing, so a replaced source's failing status
            ' appears in the same tick's snapshot.
            CheckForStuckSources()
            PublishSnapshot(isForced:=False)
        Catch ex As Exception
            functions.Log("AdsbService.OnPublishTick: unexpected error: " & ex.Message)
        End Try
    End Sub

    Private Sub PublishSnapshot(isForced As Boolean)
        SyncLock _publishLock
            Dim nowUtc As DateTime = DateTime.UtcNow
            Dim snap As AdsbSnapshot
            SyncLock _lock
                If _isDisposed OrElse Not _isRunning Then Return
                ' A timer publish is skipped only when nothing changed and the last publish is
                ' under 5 s old. For example, a clean store published 3 s ago is skipped,
                ' while at 5 s the snapshot is rebuilt so ages and expiries refresh. Forced
                ' publishes never skip.
                If Not isForced AndAlso Not _isDirty AndAlso (nowUtc - _lastPublishUtc).TotalSeconds < AgeingSnapshotSeconds Then Return

                snap = BuildSnapshot(nowUtc)
                _isDirty = False
                _lastPublishUtc = nowUtc
            End SyncLock

            RaiseEvent SnapshotReady(snap)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the snapshot to publish. Tracked, pinned and emergency aircraft in
    ''' the store are listed even when the area matches are held back.
    ''' </summary>
    Private Function BuildSnapshot(nowUtc As DateTime) As AdsbSnapshot
        ' Runs under _lock. It first drops aircraft whose position is more than 180 s old, so
        ' they leave the store, the counts and the shown list together.
        Dim toRemove As New List(Of String)()
        For Each kvp As KeyValuePair(Of String, AdsbAircraft) In _store
            If kvp.Value.GetPositionAgeSeconds(nowUtc) > RemoveAfterSeconds Then
                toRemove.Add(kvp.Key)
            End If
        Next
        For Each hex As String In toRemove
            _store.Remove(hex)
        Next

        Dim profile As AdsbFilterProfile = _settings.GlobalProfile
        Dim areasShareView As Boolean = _areaScopes.Count = 0 OrElse _settings.IsAlsoShowingMapView
        Dim isEmergencyAlert As Boolean = _settings.IsAlertingOnEmergency
        Dim emergencies As New List(Of AdsbAircraft)()
        Dim heardCount As Integer = 0
        Dim matches As New List(Of AdsbAircraft)()

        For Each aircraft As AdsbAircraft In _store.Values
            Dim matchedInArea As Boolean = False
            Dim matchesArea As Boolean = False
            ' The first area that contains the aircraft and whose profile accepts it decides
            ' the match. Being inside an area whose profile rejects the aircraft still counts
            ' it as heard.
            For Each scope As AdsbAreaScope In _areaScopes
                If scope.Contains(aircraft.Latitude, aircraft.Longitude) Then
                    matchedInArea = True
                    If AdsbFilter.Matches(aircraft, scope.Profile) Then
                        matchesArea = True
                        Exit For
                    End If
                End If
            Next
            If Not matchesArea Then
                ' The map view acts as one more area using the global profile, but only when
                ' there are no circled areas or the map view is also shown. With no viewport
                ' yet, every aircraft is treated as inside it.
                If areasShareView AndAlso
                   (_viewport Is Nothing OrElse _viewport.Contains(aircraft.Latitude, aircraft.Longitude)) Then
                    matchedInArea = True
                    If AdsbFilter.Matches(aircraft, profile) Then
                        matchesArea = True
                    End If
                End If
            End If

            If matchedInArea Then
                ' Heard counts every aircraft inside an area or the view, including muted ones
                ' and ones the filters reject.
                heardCount += 1
                If Not _mutedHexes.Contains(aircraft.Hex) Then
                    ' With alerts on, an emergency aircraft goes to the emergency list even if
                    ' no profile accepts it. It is therefore not counted in MatchCount. Muted
                    ' aircraft enter neither list.
                    If isEmergencyAlert AndAlso aircraft.EmergencyName IsNot Nothing Then
                        emergencies.Add(aircraft)
                    ElseIf matchesArea Then
                        matches.Add(aircraft)
                    End If
                End If
            End If
        Next

        Dim newEmergencies As New List(Of AdsbAircraft)()
        Dim activeEmergencies As New HashSet(Of String)(StringComparer.Ordinal)
        ' Only emergencies not present in the previous snapshot become new alerts. An aircraft
        ' still squawking on the next tick is not announced twice.
        For Each aircraft As AdsbAircraft In emergencies
            activeEmergencies.Add(aircraft.Hex)
            If Not _alertedEmergencies.Contains(aircraft.Hex) Then newEmergencies.Add(aircraft)
        Next
        _alertedEmergencies = activeEmergencies

        Dim lastSuccess As DateTime = DateTime.MinValue
        ' Starts true only when there is at least one source, so an empty source list never
        ' reads as failing.
        Dim allStatesFailing As Boolean = _states.Count > 0
        Dim anyStateIsLocal As Boolean = False
        Dim smallestRadius As Double = Double.MaxValue

        For Each state As SourceState In _states
            If state.LastSuccessUtc > lastSuccess Then lastSuccess = state.LastSuccessUtc
            If Not state.IsFailing Then allStatesFailing = False
            If state.Source.IsLocal Then anyStateIsLocal = True
            smallestRadius = Math.Min(smallestRadius, state.Source.MaxRadiusNauticalMiles)
        Next

        Dim isQueryingOnlySquawks As Boolean = _areaScopes.Count = 0 AndAlso profile.IsSquawkOnly

        ' Checked in priority order: no source, view too wide, all sources failing, no success
        ' yet, then over the limit. Example: no areas, online sources only, a 100 nm view
        ' padded to 110 nm, and a smallest source maximum of 100 nm give ViewTooWide.
        Dim status As AdsbStatusKind = AdsbStatusKind.Normal
        If _states.Count = 0 Then
            status = AdsbStatusKind.NoSource
        ElseIf _areaScopes.Count = 0 AndAlso Not anyStateIsLocal AndAlso Not isQueryingOnlySquawks AndAlso
               _viewport IsNot Nothing AndAlso _viewport.RadiusNauticalMiles * RadiusPaddingFactor > smallestRadius Then
            status = AdsbStatusKind.ViewTooWide
        ElseIf allStatesFailing Then
            status = AdsbStatusKind.SourcesFailing
        ElseIf lastSuccess = DateTime.MinValue Then
            status = AdsbStatusKind.Waiting
        ElseIf matches.Count > _settings.MaxAircraft Then
            status = AdsbStatusKind.OverLimit
        End If

        Dim ordered As New List(Of AdsbAircraft)()
        Dim included As New HashSet(Of String)(StringComparer.Ordinal)

        ' Matches are held back as a whole, not cut down. With a limit of 50 and 60 matches,
        ' none of the 60 are shown and MatchCount still reports 60. Failing and waiting states
        ' still show matches from the store.
        If status <> AdsbStatusKind.OverLimit AndAlso
           status <> AdsbStatusKind.ViewTooWide AndAlso
           status <> AdsbStatusKind.NoSource Then

            For Each aircraft As AdsbAircraft In matches
                ordered.Add(aircraft)
                included.Add(aircraft.Hex)
            Next
        End If

        ' Tracked, then pinned, then emergency aircraft are added after the matches.
        ' included.Add returns False for a hex already listed, which prevents duplicates.
        ' Hexes not in the store are skipped.
        For Each hex As String In _trackedHexes
            Dim existing As AdsbAircraft = Nothing
            If _store.TryGetValue(hex, existing) AndAlso included.Add(hex) Then
                ordered.Add(existing)
            End If
        Next

        For Each hex As String In _pinnedHexes
            Dim existing As AdsbAircraft = Nothing
            If _store.TryGetValue(hex, existing) AndAlso included.Add(hex) Then
                ordered.Add(existing)
            End If
        Next

        For Each aircraft As AdsbAircraft In emergencies
            If included.Add(aircraft.Hex) Then ordered.Add(aircraft)
        Next

        Return New AdsbSnapshot() With {
            .ShownAircraft = ordered,
            .HeardCount = heardCount,
            .MatchCount = matches.Count,
            .NewEmergencies = newEmergencies,
            .Limit = _settings.MaxAircraft,
            .Status = status,
            .GeneratedUtc = nowUtc,
            .LastSuccessUtc = lastSuccess
        }
    End Function
End Class
