Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text

''' <summary>
''' Downloads and holds the orbital elements (two line element sets) for the satellites
''' from <c>celestrak.org</c>, and gives the rest of the application one place to ask for them.
''' </summary>
''' <remarks>
''' <para>
''' A two line element set is the compact text format used to describe the orbit of a
''' satellite. From one such set the application can work out where a satellite is at any
''' moment.
''' </para>
''' <para>
''' CelesTrak asks that these sets are not fetched too often, so each set of elements is
''' downloaded at most once every six hours. A scheduled fetch that fails is retried
''' automatically, with a growing pause between attempts. Every fetch is checked before it is
''' merged into what is held, and the data is saved to disk so it survives a restart. When
''' CelesTrak is down the application keeps working with the last data it received; the first
''' failure and the recovery are each reported once as a plain text status message.
''' </para>
''' <para>
''' The full list of amateur radio satellites is only fetched while that list is wanted. It
''' contains the ISS as well, so with the list wanted one fetch covers everything. Otherwise
''' only the ISS is fetched, with a small request.
''' </para>
''' </remarks>
Public NotInheritable Class SatelliteElementService
    Implements IDisposable

    ''' <summary>Reports messages about CelesTrak, for example that it is unavailable or that it came back.</summary>
    Public Event StatusMessage(message As String, severity As EventSeverity)

    ''' <summary>Occurs after newly downloaded elements have been merged, so a displaying list or globe can refresh.</summary>
    Public Event ElementsChanged As EventHandler

#Region "Constants"

    ''' <summary>NORAD catalogue number of the International Space Station.</summary>
    Public Const IssNoradId As Integer = 25544

    ' Where everything comes from. The list link (GROUP=amateur) is bulky, while the single
    ' satellite link (CATNR=<number>) asks for the ISS alone and costs CelesTrak almost nothing.
    ' That is why the ISS is fetched its cheap way while the full list is only asked for while
    ' the amateur list is wanted.
    Private Const IssUrl As String = "https://celestrak.org/NORAD/elements/gp.php?CATNR=" &
                                     "25544&FORMAT=TLE"
    ''' <summary>
    ''' The full list answer normally also holds the ISS, so one fetch of this link can refresh
    ''' both timestamps. Fetch accepts this answer as soon as it holds at least one parsable
    ''' set, without demanding the ISS.
    ''' </summary>
    Private Const AmateurUrl As String = "https://celestrak.org/NORAD/elements/gp.php?" &
                                         "GROUP=amateur&FORMAT=TLE"

    ''' <summary>
    ''' Used only inside the plain text status messages, so changing it alters what users read
    ''' but not where the data comes from.
    ''' </summary>
    Private Const SourceName As String = "CelesTrak"

    ''' <summary>Name of the file holding the last downloaded orbit data.</summary>
    Private Const CacheFileName As String = "PinPointSatelliteElements.json"

    ''' <summary>
    ''' Contact the orbit data source at most every this many hours for each set of elements.
    ''' </summary>
    Private Const RefreshHours As Double = 6.0
    ''' <summary>How often the background check for due updates runs.</summary>
    Private Const TickIntervalMs As Integer = 30000
    ''' <summary>How long a single request to the orbit data server may take.</summary>
    Private Const RequestTimeoutMs As Integer = 20000

    ''' <summary>
    ''' A request busy for longer than this is treated as lost and is superseded so the next
    ''' attempt is possible. The client is given twenty seconds per request; the grace on top
    ''' keeps a healthy request from being handed to the timeout path.
    ''' </summary>
    Private Const StuckAfterSeconds As Integer = 90

    ''' <summary>
    ''' The longest pause inserted between retries after repeated failures.
    ''' </summary>
    ''' <remarks>
    ''' The pause after a failure uses 2 to the power of the consecutive failure count,
    ''' capped at this value so that it cannot grow forever during a long outage.
    ''' </remarks>
    Private Const MaximumBackoffMinutes As Integer = 30

    ''' <summary>
    ''' The largest exponent used when growing the pause between retries.
    ''' </summary>
    Private Const MaximumBackoffDoublings As Integer = 6

#End Region

    ''' <summary>Guards the fields below.</summary>
    Private ReadOnly _lock As New Object

    ''' <summary>All known orbit sets by NORAD number, always merged so nothing shrinks.</summary>
    Private ReadOnly _sets As New Dictionary(Of Integer, TleElements)()
    ''' <summary>When the ISS elements were last fetched.</summary>
    Private _issFetchedUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' When the full amateur radio list was last fetched.
    ''' </summary>
    ''' <remarks>
    ''' A fetch of the full list also refreshes the ISS orbit data when the list contains it.
    ''' </remarks>
    Private _amateurFetchedUtc As DateTime = DateTime.MinValue
    ''' <summary>True while the amateur list is wanted, so the full list downloads.</summary>
    Private _isAmateurWanted As Boolean
    ''' <summary>Background check for due updates.</summary>
    Private _timer As Threading.Timer
    ''' <summary>
    ''' When the next attempt to download the orbit data may be made.
    ''' </summary>
    ''' <remarks>
    ''' Holds "DateTime.MinValue" whenever there is no backoff and attempts may proceed freely.
    ''' </remarks>
    Private _nextAttemptUtc As DateTime = DateTime.MinValue
    ''' <summary>When the current fetch began, so a request that never answers can be given up on.</summary>
    Private _busyStartUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' One when a fetch is running and zero when nothing is being done. The system allows only
    ''' one fetch at a time.
    ''' </summary>
    Private _isBusy As Integer
    ''' <summary>
    ''' This value is incremented when the service starts or stops and when a hung attempt is
    ''' given up on, so that the answer to an old request arriving later cannot be confused
    ''' with a fresh one.
    ''' </summary>
    Private _generation As Integer
    ''' <summary>
    ''' How many times in succession new orbit data has failed to download and the system has
    ''' had to try again later.
    ''' </summary>
    Private _consecutiveFailures As Integer
    ''' <summary>True once the current string of failures has already been reported.</summary>
    Private _isFailureReported As Boolean
    ''' <summary>When the first failure of the current string happened.</summary>
    Private _firstFailureUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Set by Start and cleared by StopUpdating. OnTick, HandleSuccess and HandleFailure all
    ''' return early while it is false, so a fetch finishing after a stop changes nothing.
    ''' </summary>
    Private _isRunning As Boolean
    ''' <summary>
    ''' Once set it is never cleared, so Start refuses to run again and a second Dispose returns
    ''' at once.
    ''' </summary>
    Private _isDisposed As Boolean

    ''' <summary>
    ''' Guards the orbit data file. The file is rewritten in full on every save, so a second
    ''' save during a slow write has to wait its turn.
    ''' </summary>
    Private Shared ReadOnly CacheFileLock As New Object

#Region "Public members"

    ''' <summary>
    ''' True while the amateur radio satellites are wanted, so the list that is downloaded
    ''' should contain the amateur radio satellites besides the ISS instead of only the ISS.
    ''' </summary>
    ''' <remarks>
    ''' The orbit data of the amateur radio satellites is downloaded only while it is wanted,
    ''' since its server should be contacted no more often than every six hours.
    ''' </remarks>
    Public Property IsAmateurListWanted As Boolean
        Get
            ' Read under the same lock that OnTick holds while deciding what is due, so a tick
            ' sees either the old value or the new one.
            SyncLock _lock
                Return _isAmateurWanted
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock _lock
                ' Setting this starts nothing by itself. The next tick, at most thirty seconds
                ' later, fetches the full list if it was last fetched six or more hours ago;
                ' otherwise the ISS rule alone decides.
                _isAmateurWanted = value
            End SyncLock
        End Set
    End Property

    ''' <summary>Starts the service: loads the saved orbit data and starts the background check.</summary>
    Public Sub Start()
        SyncLock _lock
            ' Start does nothing after Dispose or while already running, so calling it twice
            ' never creates a second timer.
            If _isDisposed OrElse _isRunning Then Return
            _isRunning = True
            ' Bumping the generation means a fetch still running from an earlier start reports
            ' under a generation that no longer matches, and HandleSuccess and HandleFailure
            ' discard its result.
            _generation += 1
            ' A fetch cut off by StopUpdating never clears the busy flag, because its Finally
            ' sees a changed generation. Clearing it here is what lets the new run fetch
            ' again.
            _isBusy = 0
            _busyStartUtc = DateTime.MinValue
        End SyncLock

        ' Loads the saved orbit data before fetching new data.
        LoadCacheIntoMemory()

        ' The cache was read outside the lock because it touches the disk. StopUpdating or
        ' Dispose may have run meanwhile, so the state is checked again before the timer is
        ' created.
        SyncLock _lock
            If _isDisposed OrElse Not _isRunning Then Return
            ' A due time of zero runs the first check at once on a pool thread, and then every
            ' thirty seconds. With no saved data, or saved data older than six hours, a
            ' download starts right after Start.
            _timer = New Threading.Timer(AddressOf OnTick, Nothing, 0, TickIntervalMs)
        End SyncLock
    End Sub

    ''' <summary>Gets the orbit data for a satellite, or Nothing if it has not been downloaded.</summary>
    Public Function GetElements(ByVal noradId As Integer) As TleElements
        ' Unlike GetCatalog, this lookup also returns the ISS and sets that are not near
        ' Earth. An unknown number yields Nothing.
        SyncLock _lock
            Dim satelliteOrbitalData As TleElements = Nothing
            _sets.TryGetValue(noradId, satelliteOrbitalData)
            Return satelliteOrbitalData
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets the catalogue of held satellites as a new list the caller may change, sorted by name.
    ''' </summary>
    Public Function GetCatalog() As List(Of TleElements)
        SyncLock _lock
            ' BuildCatalog calls ToList while the lock is still held, so the returned list is
            ' a separate copy that later merges cannot change under the caller.
            Return BuildCatalog(_sets.Values)
        End SyncLock
    End Function

    ''' <summary>Stops all updates and cancels the timer.</summary>
    Public Sub StopUpdating()
        ' The timer is taken out of the field under the lock and disposed after it, so the
        ' lock is held only for the field swap.
        Dim runningTimer As Threading.Timer

        SyncLock _lock
            _isRunning = False
            ' A fetch already in flight now carries an old generation, so it drops its result
            ' and leaves the held data and the failure counters untouched.
            _generation += 1
            runningTimer = _timer
            _timer = Nothing
        End SyncLock

        ' A tick that is already running may still finish after this. The _isRunning and
        ' generation checks make it return without effect.
        If runningTimer IsNot Nothing Then runningTimer.Dispose()
    End Sub

    ''' <summary>Stops all updates and cancels the timer.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _lock
            ' The flag is set before stopping, so a Start that comes later is refused and
            ' cannot create a new timer.
            If _isDisposed Then Return
            _isDisposed = True
        End SyncLock

        StopUpdating()
    End Sub

    ''' <summary>
    ''' Downloads the full amateur radio list at once, merges it with the saved orbit data,
    ''' saves the result and returns the catalogue.
    ''' </summary>
    ''' <remarks>
    ''' A failure propagates as an exception so the caller can tell the user that CelesTrak
    ''' is unreachable.
    ''' </remarks>
    Public Overloads Shared Function DownloadCatalogNow() As List(Of TleElements)
        ' Shared, so it works without a running instance and leaves the in-memory sets of any
        ' instance as they are. Any exception from the request or the parsing reaches the
        ' caller and never enters the backoff.
        Dim received As List(Of TleElements) = TleElements.ParseMany(
            AdsbHttp.GetString(AmateurUrl, RequestTimeoutMs, Nothing))

        ' An answer without usable sets is treated as a failure, so it never overwrites the
        ' saved file.
        If received.Count = 0 Then
            Throw New FormatException("the answer contained no usable orbit data")
        End If

        Dim merged As New Dictionary(Of Integer, TleElements)()
        ' Starting from the saved sets keeps satellites that are missing from this answer in
        ' the file. MergeInto keeps whichever copy has the later epoch.
        Dim previous As CacheFile = ReadCacheFile()
        Dim issFetchedUtc As DateTime = DateTime.MinValue
        If previous IsNot Nothing Then
            MergeInto(merged, ParseCachedSets(previous))
            ' The ISS time is carried over from the file, so a list without the ISS neither
            ' resets nor advances the ISS schedule.
            issFetchedUtc = previous.IssFetchedUtc
        End If
        MergeInto(merged, received)

        ' Only an answer that contains the ISS counts as an ISS refresh. The full list time
        ' below is always set to now, because the full list was just fetched.
        If received.Any(Function(e) e.NoradId = IssNoradId) Then
            issFetchedUtc = DateTime.UtcNow
        End If

        ' Writing both timestamps lets a service started later load them and wait out the six
        ' hour spacing instead of fetching at once.
        SaveCache(merged.Values, issFetchedUtc, DateTime.UtcNow)
        Return BuildCatalog(merged.Values)
    End Function

#End Region

#Region "Building"

    ''' <summary>
    ''' Sorts a collection of held orbital data by name for presentation, leaving out the ISS
    ''' and satellites that are not near Earth.
    ''' </summary>
    Private Shared Function BuildCatalog(elements As IEnumerable(Of TleElements)) As List(Of TleElements)
        ' Example: near Earth sets named "beta" and "Alpha", plus the ISS, yield "Alpha" then
        ' "beta". The comparison ignores case and the ISS is left out.
        Return elements.Where(Function(e) e.NoradId <> IssNoradId AndAlso e.IsNearEarth).
                        OrderBy(Function(e) e.Name, StringComparer.OrdinalIgnoreCase).
                        ToList()
    End Function

#End Region

#Region "Updating"

    ''' <summary>Periodically checks whether a refresh is due and starts one if so.</summary>
    ''' <param name="state">Not used.</param>
    Private Sub OnTick(ByVal state As Object)
        ' Captured once, so each later step of this tick can tell whether a stop, a start or
        ' an abandonment happened meanwhile.
        Dim generation As Integer

        SyncLock _lock
            If _isDisposed OrElse Not _isRunning Then Return
            generation = _generation
        End SyncLock

        ' Timer callbacks can overlap when a request outlasts the thirty second interval. This
        ' atomic swap lets only one tick fetch; the others only look for a hung request.
        If Threading.Interlocked.CompareExchange(_isBusy, 1, 0) <> 0 Then
            CheckForHungRequest(generation)
            Return
        End If

        ' Each Return inside this Try still passes through Finally, and that is what releases
        ' the busy flag when nothing was due.
        Try
            Dim utcNow As DateTime = DateTime.UtcNow
            Dim fetchesEverything As Boolean

            SyncLock _lock
                ' During a backoff _nextAttemptUtc lies in the future, so ticks return here
                ' until that time has passed. MinValue lets every tick through.
                generation = _generation
                If Not _isRunning OrElse utcNow < _nextAttemptUtc Then Return

                ' Example: with the list wanted and last fetched seven hours ago, the full
                ' list is fetched, which also refreshes the ISS. With the list fetched two
                ' hours ago and the ISS eight hours ago, only the small ISS request is made.
                Dim amateurDue As Boolean =
                    _isAmateurWanted AndAlso
                    (utcNow - _amateurFetchedUtc).TotalHours >= RefreshHours
                ' A MinValue timestamp gives a huge age, so on a first run, or without saved
                ' data, the ISS is due at once.
                Dim issDue As Boolean = (utcNow - _issFetchedUtc).TotalHours >= RefreshHours
                If Not amateurDue AndAlso Not issDue Then Return

                fetchesEverything = amateurDue
                ' Recording the start arms CheckForHungRequest, which measures how long the
                ' fetch has been busy from this moment.
                _busyStartUtc = utcNow
            End SyncLock

            ' Fetch runs outside the lock, so readers of the held sets are not blocked during
            ' the network request.
            Fetch(fetchesEverything, generation, utcNow)
        Catch ex As Exception
            ' Errors that escape are logged and swallowed, so no exception leaves the timer
            ' callback and the next tick can try again.
            Log("SatelliteElementService.OnTick: unexpected error: " & ex.Message)
        Finally
            SyncLock _lock
                ' A changed generation means the fetch was stopped or declared hung. The busy
                ' flag then belongs to a newer fetch or is cleared by Start, so it is left
                ' alone.
                If generation = _generation Then
                    _busyStartUtc = DateTime.MinValue
                    Threading.Interlocked.Exchange(_isBusy, 0)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>Supersedes a fetch that never answered so the next attempt is possible.</summary>
    ''' <param name="generation">The generation the running fetch belongs to.</param>
    ''' <remarks>
    ''' The HTTP client already bounds each request with its own timeout, so this only fires
    ''' when something has gone badly wrong. It is handled as a failure, and the answer of the
    ''' abandoned request, if it ever arrives, is ignored.
    ''' </remarks>
    Private Sub CheckForHungRequest(ByVal generation As Integer)
        Dim abandonedGeneration As Integer

        SyncLock _lock
            ' Nothing is done when no fetch has recorded a start time, or when the generation
            ' has moved on since this tick began.
            If _busyStartUtc = DateTime.MinValue OrElse generation <> _generation Then Return
            ' Example: a request busy for sixty seconds is left alone, and one busy for
            ' ninety-five seconds is abandoned.
            If (DateTime.UtcNow - _busyStartUtc).TotalSeconds < StuckAfterSeconds Then Return

            ' The new generation makes the abandoned request's HandleSuccess, HandleFailure
            ' and Finally do nothing. The failure recorded below uses the new generation, so
            ' it still counts.
            _generation += 1
            abandonedGeneration = _generation
            _busyStartUtc = DateTime.MinValue
            ' Releasing the flag lets a later tick start a fresh attempt, once the backoff set
            ' by HandleFailure allows it.
            Threading.Interlocked.Exchange(_isBusy, 0)
        End SyncLock

        ' The current time is passed as the start, so the backoff pause counts from the moment
        ' of abandonment.
        HandleFailure("the request did not finish in time", abandonedGeneration, DateTime.UtcNow)
    End Sub

    ''' <summary>
    ''' Fetches the amateur radio list or, if that is not wanted, just the ISS from the orbit
    ''' data source, checks the answer, merges it with what is already held, and saves
    ''' everything for reuse next time.
    ''' </summary>
    ''' <param name="isAmateurScope">
    ''' True when the amateur radio list is wanted and is fetched in full; false when just the
    ''' ISS orbital data is fetched instead.
    ''' </param>
    ''' <param name="generation">The generation the fetch belongs to.</param>
    ''' <param name="startUtc">When the run began.</param>
    Private Sub Fetch(ByVal isAmateurScope As Boolean, ByVal generation As Integer, ByVal startUtc As DateTime)
        Try
            ' The ISS link is used whenever the full list is not due, even while the list is
            ' wanted.
            Dim received As List(Of TleElements) = TleElements.ParseMany(
                AdsbHttp.GetString(If(isAmateurScope, AmateurUrl, IssUrl), RequestTimeoutMs, Nothing))

            ' An answer with no parsable sets is turned into a failure, so it enters the
            ' backoff instead of counting as fresh data.
            If received.Count = 0 Then
                Throw New FormatException("the answer contained no usable orbit data")
            End If

            ' The single satellite request must return the ISS itself. For the full list, any
            ' non-empty answer is accepted.
            If Not isAmateurScope AndAlso
               Not received.Any(Function(e) e.NoradId = IssNoradId) Then
                Throw New FormatException("the answer did not contain the ISS")
            End If

            HandleSuccess(received, isAmateurScope, generation)
        Catch ex As AdsbHttpException
            ' Both catch paths record the failure with the run's start time, so the backoff is
            ' measured from when the attempt began.
            HandleFailure(ex.Message, generation, startUtc)
        Catch ex As Exception
            HandleFailure(ex.Message, generation, startUtc)
        End Try
    End Sub

    ''' <summary>Merges a newly downloaded set into what is held and publishes an update.</summary>
    ''' <param name="received">The new orbit data.</param>
    ''' <param name="isAmateurScope">
    ''' True when the amateur radio list was downloaded this time, so its timestamp advances.
    ''' </param>
    ''' <param name="generation">The generation the fetch belongs to.</param>
    Private Sub HandleSuccess(ByVal received As List(Of TleElements),
                              ByVal isAmateurScope As Boolean,
                              ByVal generation As Integer)
        Dim recoveryMessage As String = Nothing
        Dim sets As List(Of TleElements)
        Dim issFetchedUtc As DateTime
        Dim amateurFetchedUtc As DateTime

        SyncLock _lock
            ' A result from a stopped run or an abandoned request is dropped without touching
            ' the held data or the counters.
            If generation <> _generation OrElse Not _isRunning Then Return

            Dim utcNow As DateTime = DateTime.UtcNow
            ' Merging never removes a satellite, so a shorter answer, such as the ISS alone,
            ' leaves the rest of the held list in place.
            MergeInto(_sets, received)
            ' When the full list lacks the ISS, its timestamp stays old and a later tick
            ' fetches the ISS separately.
            If received.Any(Function(e) e.NoradId = IssNoradId) Then _issFetchedUtc = utcNow
            If isAmateurScope Then _amateurFetchedUtc = utcNow

            ' The one failure message of a string is paired with one recovery message.
            ' Example: if the first failure started 3725 seconds before this success, the text
            ' reads "unavailable for 1 hour 2 minutes".
            If _isFailureReported Then
                recoveryMessage = "Orbit data from " & SourceName & " is available again" &
                                  If(_firstFailureUtc <> DateTime.MinValue,
                                     " (it was unavailable for " & FormatDuration(utcNow - _firstFailureUtc) & ")",
                                     "") & "."
            End If
            ' Clearing the counters and the backoff ends the string of failures, so the next
            ' failure starts again at a one minute pause and is reported again.
            _consecutiveFailures = 0
            _isFailureReported = False
            _firstFailureUtc = DateTime.MinValue
            _nextAttemptUtc = DateTime.MinValue

            ' The snapshot and timestamps are copied under the lock. The disk write and the
            ' events below can then run without holding it, and event handlers may call
            ' GetCatalog or GetElements.
            sets = New List(Of TleElements)(_sets.Values)
            issFetchedUtc = _issFetchedUtc
            amateurFetchedUtc = _amateurFetchedUtc
        End SyncLock

        ' Sets and times saved meanwhile by DownloadCatalogNow are kept in the file.
        Dim merged As New Dictionary(Of Integer, TleElements)()
        Dim previous As CacheFile = ReadCacheFile()
        If previous IsNot Nothing Then
            MergeInto(merged, ParseCachedSets(previous))
            If previous.IssFetchedUtc > issFetchedUtc Then issFetchedUtc = previous.IssFetchedUtc
            If previous.AmateurFetchedUtc > amateurFetchedUtc Then amateurFetchedUtc = previous.AmateurFetchedUtc
        End If
        MergeInto(merged, sets)
        SaveCache(merged.Values, issFetchedUtc, amateurFetchedUtc)

        If recoveryMessage IsNot Nothing Then
            RaiseEvent StatusMessage(recoveryMessage, EventSeverity.Info)
        End If
        ' Raised after every successful merge, even when no received set had a newer epoch.
        RaiseEvent ElementsChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Records a failed fetch attempt and schedules the next one using a backoff algorithm.</summary>
    ''' <param name="reason">Short plain text reason, for the log.</param>
    ''' <param name="generation">The generation the fetch belongs to.</param>
    ''' <param name="startUtc">When the run began.</param>
    Private Sub HandleFailure(ByVal reason As String,
                              ByVal generation As Integer,
                              ByVal startUtc As DateTime)
        Dim failureMessage As String = Nothing
        Dim consecutiveFailures As Integer

        SyncLock _lock
            ' A failure from a stopped run or a superseded request neither counts nor moves
            ' the backoff.
            If generation <> _generation OrElse Not _isRunning Then Return

            _consecutiveFailures += 1
            consecutiveFailures = _consecutiveFailures
            ' The first failure's start time is kept so the recovery message can show how long
            ' the outage lasted.
            If _consecutiveFailures = 1 Then _firstFailureUtc = startUtc

            ' Worked values: failures one to five give pauses of 1, 2, 4, 8 and 16 minutes.
            ' The sixth gives 2 to the 5th, which is 32, capped to 30, and every later failure
            ' stays at 30.
            Dim pauseMinutes As Double = Math.Min(MaximumBackoffMinutes,
                                                  2.0 ^ Math.Min(
                                                      _consecutiveFailures - 1, MaximumBackoffDoublings))
            ' The pause counts from the start of the attempt. Ticks come every thirty seconds,
            ' so the retry happens on the first tick after this time.
            _nextAttemptUtc = startUtc.AddMinutes(pauseMinutes)

            ' Only the first failure of a string raises a status message; later ones are only
            ' logged, so a long outage does not repeat the warning.
            If Not _isFailureReported Then
                _isFailureReported = True
                failureMessage = "Orbit data for the satellites could not be fetched from " &
                                 SourceName & ": " & reason &
                                 ". PinPoint APRS will keep trying automatically. Until then positions " &
                                 "are calculated from the last orbit data it received, and the ISS falls " &
                                 "back to the live position service."
            End If
        End SyncLock

        ' Every failure is logged with its running count, including those not shown to users.
        Log("SatelliteElementService: CelesTrak failed (" & consecutiveFailures & " in a row): " & reason)
        If failureMessage IsNot Nothing Then
            RaiseEvent StatusMessage(failureMessage, EventSeverity.Warning)
        End If
    End Sub

    ''' <summary>Adds downloaded elements into the store, keeping whatever is newer.</summary>
    ''' <param name="target">The store.</param>
    ''' <param name="received">The elements to add.</param>
    Private Shared Sub MergeInto(ByVal target As Dictionary(Of Integer, TleElements),
                                 ByVal received As IEnumerable(Of TleElements))
        For Each elementsSupersede As TleElements In received
            Dim elementsPresent As TleElements = Nothing
            ' A set not yet held is added. One with an equal or later epoch replaces the held
            ' set, and one with an earlier epoch is ignored. Nothing is ever removed.
            If Not target.TryGetValue(elementsSupersede.NoradId, elementsPresent) OrElse
               elementsSupersede.EpochUtc >= elementsPresent.EpochUtc Then
                target(elementsSupersede.NoradId) = elementsSupersede
            End If
        Next
    End Sub

    ''' <summary>Formats a span of time for the plain text recovery message.</summary>
    ''' <param name="duration">The span of time.</param>
    Private Shared Function FormatDuration(ByVal duration As TimeSpan) As String
        ' Negative spans are clamped to zero. Spans under ninety seconds are shown in seconds,
        ' for example "45 seconds"; longer spans are shown in minutes, or in hours and
        ' minutes.
        Dim seconds As Integer = CInt(Math.Max(0.0, Math.Round(duration.TotalSeconds)))
        If seconds < StuckAfterSeconds Then
            Return seconds & If(seconds = 1, " second", " seconds")
        End If

        ' Math.Round rounds midpoints to even: 150 seconds gives 2.5 and so 2 minutes. At
        ' least 90 seconds reach this point, which is 1.5 and so 2, so "minutes" is always
        ' plural here.
        Dim totalMinutes As Integer = CInt(Math.Round(seconds / 60.0))
        If totalMinutes < 60 Then Return totalMinutes & " minutes"

        ' Example: 3725 seconds rounds to 62 minutes, which splits into 1 hour and 2 minutes;
        ' 7200 seconds gives "2 hours" with no minute part.
        Dim hours As Integer = totalMinutes \ 60
        Dim minutes As Integer = totalMinutes Mod 60
        Return hours & If(hours = 1, " hour", " hours") &
               If(minutes > 0, " " & minutes & If(minutes = 1, " minute", " minutes"), "")
    End Function

#End Region

#Region "Cache"

    ''' <summary>Copies the cached orbit data into memory so that a usable catalog is available immediately at start.</summary>
    Private Sub LoadCacheIntoMemory()
        ' With no file read, the store stays empty and both timestamps stay at MinValue, so
        ' the first tick fetches at once.
        Dim file As CacheFile = ReadCacheFile()
        If file Is Nothing Then Return

        SyncLock _lock
            ' The sets are merged, so a held set with a later epoch survives. The file
            ' timestamps, though, are copied over as they are and decide when the next fetch
            ' is due.
            MergeInto(_sets, ParseCachedSets(file))
            _issFetchedUtc = file.IssFetchedUtc
            _amateurFetchedUtc = file.AmateurFetchedUtc
        End SyncLock
    End Sub

    ''' <summary>Turns the cached entries back into elements sets.</summary>
    ''' <param name="file">The cache file.</param>
    Private Shared Function ParseCachedSets(ByVal file As CacheFile) As List(Of TleElements)
        Dim parsed As New List(Of TleElements)()
        For Each cached As CachedSet In file.Sets
            Dim elements As TleElements = Nothing
            Dim reason As String = Nothing
            ' Entries that fail to parse are skipped silently, so one bad entry does not lose
            ' the rest of the file.
            If TleElements.TryParse(cached.Name, cached.Line1, cached.Line2, elements, reason) Then
                parsed.Add(elements)
            End If
        Next
        Return parsed
    End Function

    ''' <summary>Reads the cache file, or returns Nothing.</summary>
    Private Shared Function ReadCacheFile() As CacheFile
        Dim status As SafeFileLoadStatus
        Try
            ' The shared lock serialises this read against SaveCache in any instance or shared
            ' method of this process.
            SyncLock CacheFileLock
                Return SafeFile.LoadJson(Of CacheFile)(DataLocationService.GetFilePath(CacheFileName),
                                                       status)
            End SyncLock
        Catch ex As Exception
            ' Any read error becomes Nothing, which every caller treats as having no saved
            ' data.
            Log("SatelliteElementService: saved orbit data could not be read (it will be fetched again): " &
                ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>Writes the downloaded orbit data to disk so it is already available next time.</summary>
    ''' <param name="elements">The orbit data.</param>
    ''' <param name="issFetchedUtc">When the ISS elements were last fetched.</param>
    ''' <param name="amateurFetchedUtc">When the amateur radio list was last downloaded.</param>
    Private Shared Sub SaveCache(ByVal elements As IEnumerable(Of TleElements),
                                 ByVal issFetchedUtc As DateTime,
                                 ByVal amateurFetchedUtc As DateTime)
        Try
            ' Only the name and the two element lines are stored. Everything else, such as the
            ' epoch, is worked out again by TryParse when the file is loaded.
            Dim file As New CacheFile() With {
                .IssFetchedUtc = issFetchedUtc,
                .AmateurFetchedUtc = amateurFetchedUtc}
            For Each elementsSuperseded As TleElements In elements
                file.Sets.Add(New CachedSet() With {
                    .Name = elementsSuperseded.Name,
                    .Line1 = elementsSuperseded.Line1,
                    .Line2 = elementsSuperseded.Line2})
            Next

            ' Serialisation happens before the file lock is taken, so the lock covers only the
            ' write.
            Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(file, Newtonsoft.Json.Formatting.Indented)
            SyncLock CacheFileLock
                SafeFile.WriteAllTextSafely(DataLocationService.GetFilePath(CacheFileName), json,
                                            Encoding.UTF8)
            End SyncLock
        Catch ex As Exception
            ' A failed write is logged but not rethrown. The in-memory sets stay in use and
            ' the fetch still counts as a success.
            Log("SatelliteElementService: orbit data could not be saved (positions are still calculated " &
                "this session): " & ex.Message)
        End Try
    End Sub

    ''' <summary>Reads the catalogue from the saved orbit data.</summary>
    Public Overloads Shared Function ReadSavedCatalog() As List(Of TleElements)
        Dim file As CacheFile = ReadCacheFile()
        ' Without saved data an empty list is returned, never Nothing.
        If file Is Nothing Then Return New List(Of TleElements)()
        Return BuildCatalog(ParseCachedSets(file))
    End Function

    ''' <summary>
    ''' Gets when the saved amateur radio list was last downloaded, used to show how old the
    ''' displayed data is.
    ''' </summary>
    Public Overloads Shared Function GetSavedCatalogTime() As DateTime
        Dim file As CacheFile = ReadCacheFile()
        If file Is Nothing Then Return DateTime.MinValue
        ' This is the full list time, not the ISS time. It is MinValue when nothing was saved.
        Return file.AmateurFetchedUtc
    End Function

    ''' <summary>Cache of orbital element data sets.</summary>
    Private NotInheritable Class CacheFile
        ''' <summary>
        ''' The MinValue defaults mean that a file without these fields makes both sets due at
        ''' once.
        ''' </summary>
        Public Property IssFetchedUtc As DateTime = DateTime.MinValue
        Public Property AmateurFetchedUtc As DateTime = DateTime.MinValue
        Public Property Sets As New List(Of CachedSet)()
    End Class

    ''' <summary>One cached orbital element data set.</summary>
    Private NotInheritable Class CachedSet
        ''' <summary>
        ''' The non-null defaults mean an entry missing a line passes empty text to TryParse
        ''' rather than Nothing.
        ''' </summary>
        Public Property Name As String = String.Empty
        Public Property Line1 As String = String.Empty
        Public Property Line2 As String = String.Empty
    End Class

#End Region

End Class
