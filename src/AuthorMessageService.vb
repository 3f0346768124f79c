Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Cache
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

''' <summary>
''' Downloads "messages from the PinPoint author" and decides what the app shows.
'''
''' <para>The official note is a small public JSON file on the web server.
''' Every few hours the app checks whether that file has changed (HTTPS GET with
''' an If-Modified-Since header). If it has, the whole file is downloaded and
''' cached; if not, nothing crosses the wire except the header exchange.</para>
'''
''' <para>The cached download, plus which message ids this user has read, are
''' saved to a small file in the user's Documents folder so note content stays
''' available without a network connection.</para>
'''
''' <para>The file is plain data that the server owner can edit at any time;
''' everything visibility-related (the addressing list, build range, date gates)
''' is evaluated here, on the client, every time the list is produced.</para>
''' </summary>
Public NotInheritable Class AuthorMessageService
    Implements IDisposable

    ''' <summary>URL of the live (public) official notes file on the server.</summary>
    Private Const MessagesUrl As String = "https://www.notes.example/messages.json"

    ''' <summary>
    ''' URL of the preview / draft file on the server. The author writes a note here
    ''' before adding it to the live file; the app shows the preview only to the
    ''' author, and even to that user the preview wears a "PREVIEW" badge so it can
    ''' never be mistaken for what everyone actually sees.
    ''' </summary>
    Private Const PreviewUrl As String = "https://www.notes.example/messages-preview.json"

    ''' <summary>
    ''' Internal-ID prefix for preview notes, so the per-user read and notified
    ''' state for the draft is kept separately from the real notes and never
    ''' collides with a live note sharing an id.
    ''' </summary>
    Private Const PreviewIdPrefix As String = "preview:"

    ''' <summary>
    ''' Base callsign that may read the preview file, on any SSID. Preview
    ''' visibility is only ever decided from the local settings, never from the
    ''' downloaded file.
    ''' </summary>
    Public Const PreviewCallsign As String = "N0CALL"

    ''' <summary>Where the small state file (read marks, last-modified) is kept.</summary>
    Private Const StateFileName As String = "PinPointAuthorMessages.json"

    ''' <summary>The only date format used in the file.</summary>
    Private Const DateFormat As String = "yyyy-MM-dd"

    ''' <summary>The file layout version this build understands.</summary>
    Private Const SupportedFormatVersion As Integer = 1

    ''' <summary>The one category that gets special emphasis in the UI.</summary>
    Public Const ImportantCategory As String = "Important"

    ''' <summary>How often the server file is re-checked: every 3 hours.</summary>
    Public Const CheckIntervalMs As Integer = 3 * 60 * 60 * 1000

    ''' <summary>After a failed or unchanged check the next attempt comes sooner.</summary>
    Private Const OfflineRetryMs As Integer = 15 * 60 * 1000

    ''' <summary>Wait after startup before the first check, so the app launches fast.</summary>
    Private Const FirstCheckDelayMs As Integer = 5000

    ''' <summary>Generous network timeouts; the file is tiny.</summary>
    Private Const DownloadTimeoutMs As Integer = 15000

    ''' <summary>Hard safety limit; a legitimate file is far smaller.</summary>
    Private Const MaxFileBytes As Integer = 256 * 1024

    ''' <summary>
    ''' Outcome of one attempt to download a file from the server.
    ''' </summary>
    Private Enum DownloadResult
        Downloaded
        NotModified
        NotFound
        Failed
    End Enum

    ''' <summary>All mutable state below is guarded by this lock.</summary>
    Private ReadOnly _lock As New Object

    ''' <summary>Per-user set of note ids this user has opened (also stored locally).</summary>
    Private ReadOnly _readIds As New HashSet(Of String)(StringComparer.Ordinal)

    ''' <summary>
    ''' Note ids already reported to the user by the announcement paths (launch
    ''' messages and the red-dot indicator). Once reported they are never
    ''' reported again; a note that arrives later is reported then. Kept
    ''' separate from the read marks.
    ''' </summary>
    Private ReadOnly _notifiedIds As New HashSet(Of String)(StringComparer.Ordinal)

    ''' <summary>Last successfully downloaded and validated file, kept for offline viewing.</summary>
    Private _cachedMessages As New List(Of AuthorMessage)

    ''' <summary>
    ''' The preview / draft file's messages (downloaded only when the local user is
    ''' the preview author). They are not filtered but shown with display-time
    ''' warnings (missing fields, notes that are not yet / no longer visible to
    ''' users, build-range, addressing, category and link problems) so the author
    ''' can proof a note before publishing it. Held only in memory.
    ''' </summary>
    Private _previewMessages As New List(Of AuthorMessage)

    ''' <summary>Guards against two timer callbacks running the check at once.</summary>
    Private _isCheckRunning As Integer

    ''' <summary>Last known Last-Modified value of the live file (IfModifiedSince header).</summary>
    Private _lastModified As String = ""

    ''' <summary>
    ''' Local date of the most recent MessagesChanged event, so the timer can tell
    ''' when the day rolled over and the displayed notes need a refresh.
    ''' </summary>
    Private _lastChangedDay As Date = Date.Today

    Private _timer As System.Threading.Timer = Nothing
    Private _isDisposed As Boolean

    ''' <summary>Raised on the timer thread whenever the displayed content changed.</summary>
    Public Event MessagesChanged As EventHandler

    ''' <summary>Raised whenever the read state changed.</summary>
    Public Event ReadStateChanged As EventHandler

    Public Sub New()
        ' The cache is loaded before Start, so previously downloaded notes are available
        ' offline right after construction.
        LoadState()
    End Sub

    ''' <summary>
    ''' Starts the periodic check. The first check runs shortly after startup,
    ''' later checks run about three hours apart.
    ''' </summary>
    Public Sub Start()
        SyncLock _lock
            ' Calling Start again does nothing, and a disposed service cannot be restarted.
            If _isDisposed OrElse _timer IsNot Nothing Then
                Return
            End If
            ' The period is Infinite, so the timer fires once. Each callback re-arms it
            ' through ScheduleNext, so the timer never starts a new check while one is still
            ' running.
            _timer = New System.Threading.Timer(AddressOf TimerCallback, Nothing, FirstCheckDelayMs, Timeout.Infinite)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs a check now, off the GUI thread. If one is already running this does
    ''' nothing, and the running check reschedules the regular timer when it is
    ''' done. Safe to call from any thread.
    ''' </summary>
    Public Sub RequestCheckNow()
        ' Does nothing before Start or after Dispose, because ScheduleNext returns early while
        ' _timer is Nothing.
        ScheduleNext(0)
    End Sub

    ''' <summary>
    ''' True when the local user is the preview author (any SSID), so the Author
    ''' Messages window can show its Preview button. The decision is purely local
    ''' (the callsign in the app's own settings), never based on anything downloaded.
    ''' </summary>
    Public ReadOnly Property IsPreviewAuthor As Boolean
        Get
            ' Both sides go through the same normalization, so lowercase, a slashed zero or a
            ' "-0" suffix in the setting still match. Any SSID after the first hyphen is
            ' ignored.
            Return NormalizeCallsign(If(My.Settings.aprsMyCallsign, "")).Split("-"c)(0) = PreviewCallsign
        End Get
    End Property

    ''' <summary>
    ''' Timer thread entry point: run a check, then decide when the timer fires again.
    ''' </summary>
    Private Sub TimerCallback(state As Object)
        ' The early return skips the Finally below, so a callback that finds a check running
        ' does not reschedule the timer. The running check sets the next delay when it ends,
        ' which is why RequestCheckNow needs no reschedule of its own.
        If Interlocked.Exchange(_isCheckRunning, 1) = 1 Then
            Return
        End If

        ' Stays at the 15-minute retry unless CheckNow returns True. A not-modified answer
        ' returns True, so it moves the next check out to the full interval just as a new file
        ' does.
        Dim nextDelayMs As Integer = OfflineRetryMs
        Try
            If CheckNow() Then
                nextDelayMs = CheckIntervalMs
            ElseIf Date.Today <> GetLastChangedDay() Then
                ' No server change, but the day rolled over since the displayed
                ' notes were produced: refresh them so date gates apply.
                RaiseMessagesChanged()
            End If
        Catch ex As Exception
            functions.Log("AuthorMessages: unexpected error during check: " & ex.Message)
        Finally
            Interlocked.Exchange(_isCheckRunning, 0)
            ' This runs in Finally, so even an unexpected exception leaves the timer armed.
            ' The delay was chosen before the Try, so an exception keeps the short retry.
            ScheduleNext(nextDelayMs)
        End Try
    End Sub

    ''' <summary>
    ''' Sets when the timer fires next. Safe if the timer was already disposed.
    ''' </summary>
    Private Sub ScheduleNext(delayMs As Integer)
        SyncLock _lock
            If _isDisposed OrElse _timer Is Nothing Then
                Return
            End If
            Try
                ' Keeping the period Infinite keeps the timer one-shot. A running check then
                ' decides alone when the next one happens.
                _timer.Change(delayMs, Timeout.Infinite)
            Catch ex As ObjectDisposedException
                ' Disposed between the check above and the call below.
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Downloads the live file if its Last-Modified value changed, validates it and
    ''' updates the cache. Never throws; a failed attempt keeps the previous cache,
    ''' so the app shows slightly old notes rather than nothing. For the preview
    ''' author the preview file is refreshed too.
    ''' </summary>
    ''' <returns>True if the live file was checked successfully (changed or not
    ''' modified), False otherwise.</returns>
    Private Function CheckNow() As Boolean
        ' The preview is refreshed first, so its result can still force a redraw when the live
        ' download or parse below fails.
        Dim previewChanged As Boolean = RefreshPreviewMessages()

        Dim lastModified As String
        SyncLock _lock
            lastModified = _lastModified
        End SyncLock

        Dim content As String = Nothing
        Dim newLastModified As String = ""
        Select Case TryDownload(MessagesUrl, lastModified, content, newLastModified)
            Case DownloadResult.NotModified
                ' A not-modified answer still redraws, which picks up preview changes and date
                ' gates and records today's date for the day-rollover check.
                RaiseMessagesChanged()
                Return True
            Case DownloadResult.NotFound, DownloadResult.Failed
                ' Offline or unexpected: keep the previous cache and try again
                ' later. A preview refresh still redraws the GUI.
                If previewChanged Then
                    RaiseMessagesChanged()
                End If
                Return False
        End Select

        Dim errorText As String = Nothing
        Dim file As AuthorMessageFile = ParseServerFile(content, errorText)
        If file Is Nothing Then
            ' A broken or unknown file must never replace a good cache. Redraw
            ' anyway if the preview changed above.
            If previewChanged Then
                RaiseMessagesChanged()
            End If
            Return False
        End If

        SyncLock _lock
            ' The cache is replaced before pruning so the prune sees the new ids.
            ' _lastModified advances only here, with a valid file, so a broken file leaves the
            ' old validator and is downloaded again in full next time.
            _cachedMessages = file.Messages
            _lastModified = newLastModified
            PruneStateToCurrentIds()
            SaveStateLocked()
        End SyncLock
        ' Raised after the lock is released, so handlers that call back into this class from
        ' another thread are not blocked by this thread holding it.
        RaiseMessagesChanged()
        Return True
    End Function

    ''' <summary>
    ''' Downloads the preview file (only for the preview author) and updates
    ''' _previewMessages. The preview file is small and transient, so it is simply
    ''' fetched without an If-Modified-Since header; a missing file (the normal case)
    ''' just clears a stale preview. Never throws.
    ''' </summary>
    ''' <returns>True if the in-memory preview content changed and the GUI should redraw.</returns>
    Private Function RefreshPreviewMessages() As Boolean
        If Not IsPreviewAuthor Then
            Return ClearPreviewMessages()
        End If

        Dim content As String = Nothing
        Dim newLastModified As String = ""
        ' No validator is sent, so every check downloads the whole preview. A Failed result
        ' keeps the previous preview in memory.
        Select Case TryDownload(PreviewUrl, "", content, newLastModified)
            Case DownloadResult.NotFound
                Return ClearPreviewMessages()
            Case DownloadResult.NotModified, DownloadResult.Failed
                Return False
        End Select

        Dim errorText As String = Nothing
        Dim file As AuthorMessageFile = ParseServerFile(content, errorText)
        ' A broken preview file is shown as a note itself so the author sees it
        ' immediately, instead of the preview silently vanishing.
        Dim previewList As List(Of AuthorMessage) = If(file IsNot Nothing,
            file.Messages,
            New List(Of AuthorMessage) From {
            New AuthorMessage With {
                .Id = "file-error",
                .[Date] = Date.Today.ToString(DateFormat, CultureInfo.InvariantCulture),
                .Category = ImportantCategory,
                .Title = "messages-preview.json could not be read",
                .Body = errorText
            }})

        SyncLock _lock
            _previewMessages = previewList
            ' Pruning here keeps read marks only for ids that are in the live cache or the new
            ' preview. ClearPreviewMessages does not prune, so marks for a cleared preview
            ' stay until the next prune.
            PruneStateToCurrentIds()
            SaveStateLocked()
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Clears any leftover preview content (the user is no longer the preview
    ''' author, or the preview file was deleted). Returns True if something was
    ''' cleared, so the GUI redraws.
    ''' </summary>
    Private Function ClearPreviewMessages() As Boolean
        SyncLock _lock
            If _previewMessages.Count = 0 Then
                Return False
            End If
            ' A new list is assigned rather than the old one cleared; the check above makes a
            ' second call return False.
            _previewMessages = New List(Of AuthorMessage)()
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Raises MessagesChanged: the displayed content changed. Also records the
    ''' local date of the change, so the timer can later tell whether the day
    ''' rolled over.
    ''' </summary>
    Private Sub RaiseMessagesChanged()
        SyncLock _lock
            _lastChangedDay = Date.Today
        End SyncLock
        ' Raised on whichever thread called, usually the timer thread, not the GUI thread.
        RaiseEvent MessagesChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Local date of the most recent displayed-content change; see RaiseMessagesChanged.
    ''' </summary>
    Private Function GetLastChangedDay() As Date
        SyncLock _lock
            Return _lastChangedDay
        End SyncLock
    End Function

    ''' <summary>
    ''' Performs one guarded HTTPS GET with an If-Modified-Since validator.
    ''' Never throws.
    ''' </summary>
    Private Shared Function TryDownload(url As String, lastModified As String, ByRef content As String, ByRef newLastModified As String) As DownloadResult
        Try
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "GET"
            request.Timeout = DownloadTimeoutMs
            request.ReadWriteTimeout = DownloadTimeoutMs
            request.UserAgent = Main.HttpUserAgent
            request.AllowAutoRedirect = True
            ' Bypasses the local HTTP cache, so the If-Modified-Since header actually reaches
            ' the server and a cached copy never answers for it.
            request.CachePolicy = New RequestCachePolicy(RequestCacheLevel.NoCacheNoStore)
            Dim changed As Date
            ' The stored value is the server's raw Last-Modified string, read as UTC. An empty
            ' or unparsable value sends an unconditional GET, which always downloads the full
            ' file.
            If Not String.IsNullOrEmpty(lastModified) AndAlso
               Date.TryParse(lastModified, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, changed) Then
                request.IfModifiedSince = changed
            End If

            ' HttpWebRequest reports 304 and 404 as a WebException, so those outcomes are
            ' handled in the Catch below, not here.
            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                ' A redirect away from https must not silently divert requests.
                If response.ResponseUri Is Nothing OrElse
                   Not String.Equals(response.ResponseUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                    functions.Log("AuthorMessages: redirected away from https; ignored")
                    Return DownloadResult.Failed
                End If

                Using stream As Stream = response.GetResponseStream()
                    Using memory As New MemoryStream()
                        Dim buffer(8191) As Byte
                        Dim bytesRead As Integer = stream.Read(buffer, 0, buffer.Length)
                        While bytesRead > 0
                            memory.Write(buffer, 0, bytesRead)
                            ' The limit is checked after each 8 KB chunk, so at most 262,144 +
                            ' 8,192 = 270,336 bytes are buffered before the download is
                            ' abandoned.
                            If memory.Length > MaxFileBytes Then
                                functions.Log("AuthorMessages: server file exceeds " & MaxFileBytes & " bytes; ignored")
                                Return DownloadResult.Failed
                            End If
                            bytesRead = stream.Read(buffer, 0, buffer.Length)
                        End While
                        content = Encoding.UTF8.GetString(memory.ToArray())
                    End Using
                End Using
                ' A server without Last-Modified stores "", which makes the next request
                ' unconditional.
                newLastModified = If(response.Headers(HttpResponseHeader.LastModified), "")
                Return DownloadResult.Downloaded
            End Using
        Catch ex As WebException
            Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            Try
                ' A 304 only comes back when an If-Modified-Since header was sent.
                If response IsNot Nothing AndAlso response.StatusCode = HttpStatusCode.NotModified Then
                    Return DownloadResult.NotModified
                End If
                If response IsNot Nothing AndAlso response.StatusCode = HttpStatusCode.NotFound Then
                    ' For the preview file this is the normal resting state.
                    functions.Log("AuthorMessages: " & url & " not found")
                    Return DownloadResult.NotFound
                End If
                functions.Log("AuthorMessages: download of " & url & " failed: " & ex.Message)
                Return DownloadResult.Failed
            Finally
                ' The error response is disposed on every path so its connection is released.
                If response IsNot Nothing Then
                    response.Dispose()
                End If
            End Try
        Catch ex As Exception
            functions.Log("AuthorMessages: download of " & url & " failed: " & ex.Message)
            Return DownloadResult.Failed
        End Try
    End Function

    ''' <summary>
    ''' Deserializes and validates the JSON text used by both the live and the preview
    ''' file. Unparsable, empty, wrong-version or structurally invalid content yields
    ''' Nothing and a logged error text.
    ''' </summary>
    Private Shared Function ParseServerFile(json As String, ByRef errorText As String) As AuthorMessageFile
        errorText = Nothing
        Try
            If String.IsNullOrWhiteSpace(json) Then
                errorText = "The file is empty."
            Else
                ' Parse errors throw and are reported by the Catch below as invalid JSON.
                Dim file As AuthorMessageFile = JsonConvert.DeserializeObject(Of AuthorMessageFile)(json, CreateJsonSettings())
                If file Is Nothing OrElse file.Messages Is Nothing Then
                    errorText = "The file has no ""messages"" list."
                ElseIf file.FormatVersion > SupportedFormatVersion Then
                    errorText = "formatVersion " & file.FormatVersion & " is newer than this build supports (" & SupportedFormatVersion & ")."
                Else
                    ' A null entry from odd JSON must not get into the cache.
                    file.Messages.RemoveAll(Function(m) m Is Nothing)
                    Return file
                End If
            End If
        Catch ex As Exception
            errorText = "The file is not valid JSON: " & ex.Message
        End Try
        ' Every failure path reaches this log; a valid file returned earlier.
        functions.Log("AuthorMessages: server file ignored: " & errorText)
        Return Nothing
    End Function

    ''' <summary>
    ''' Settings for reading the server file and the local state file. Unknown
    ''' members are tolerated so future file versions can add fields safely, and
    ''' no built-in date conversion is used because dates are plain strings here.
    ''' </summary>
    Private Shared Function CreateJsonSettings() As JsonSerializerSettings
        ' These settings also serialize the state file, so null members are left out when it
        ' is written.
        Return New JsonSerializerSettings() With {
            .DateParseHandling = Newtonsoft.Json.DateParseHandling.None,
            .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore,
            .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
        }
    End Function

    ''' <summary>
    ''' Returns the currently visible notes for the local user: the cached file,
    ''' filtered at display time by date gates, the callsign addressing list and
    ''' the build range, plus (only for the preview author) the preview file's
    ''' drafts, each wearing a "PREVIEW" badge with its warnings. The result is
    ''' sorted: previews first, then Important first, newest first.
    ''' </summary>
    Public Function GetVisibleMessages() As List(Of AuthorMessageView)
        Dim result As New List(Of AuthorMessageView)()
        ' Read once, so every note in one list is judged against the same callsign.
        Dim myCallsign As String = If(My.Settings.aprsMyCallsign, "")
        Dim previewEnabled As Boolean = IsPreviewAuthor
        Dim currentBuild As Long
        Long.TryParse("261110", currentBuild)
        ' Captured once, so all date gates in one pass use the same day even across midnight.
        Dim today As Date = Date.Today

        SyncLock _lock
            ' Keep the first view when the same id reaches the list twice.
            Dim shownIds As New HashSet(Of String)(StringComparer.Ordinal)
            For Each message As AuthorMessage In _cachedMessages
                Dim view As AuthorMessageView = TryCreateView(message, myCallsign, currentBuild, today)
                If view IsNot Nothing AndAlso shownIds.Add(view.Id) Then
                    result.Add(view)
                End If
            Next
            If previewEnabled Then
                ' Ids of the live notes, so a draft reusing one gets a warning.
                Dim liveIds As New HashSet(Of String)((From m As AuthorMessage In _cachedMessages
                                                       Where Not String.IsNullOrWhiteSpace(m.Id)
                                                       Select m.Id.Trim()), StringComparer.Ordinal)
                For previewIndex As Integer = 0 To _previewMessages.Count - 1
                    Dim view As AuthorMessageView = CreatePreviewView(_previewMessages(previewIndex), previewIndex, myCallsign, currentBuild, today, liveIds)
                    ' CreatePreviewView never returns Nothing, so every draft reaches this
                    ' check.
                    If shownIds.Add(view.Id) Then
                        result.Add(view)
                    End If
                Next
            End If
        End SyncLock

        ' List.Sort is not stable, so views equal in group and date may appear in any order.
        result.Sort(AddressOf CompareForDisplay)
        Return result
    End Function

    ''' <summary>
    ''' Display order: previews at the very top (preview author only), then
    ''' Important messages, newest first within each group.
    ''' </summary>
    Private Shared Function CompareForDisplay(a As AuthorMessageView, b As AuthorMessageView) As Integer
        If a.IsPreview <> b.IsPreview Then
            Return If(a.IsPreview, -1, 1)
        End If
        If a.IsImportant <> b.IsImportant Then
            Return If(a.IsImportant, -1, 1)
        End If
        ' b is compared to a, so newer dates come first.
        Return b.PublishedDate.CompareTo(a.PublishedDate)
    End Function

    ''' <summary>
    ''' Number of visible notes this user has not opened yet (drives the red dot
    ''' and the Read All button availability).
    ''' </summary>
    Public Function GetUnreadCount() As Integer
        ' Rebuilds and filters the full list on every call.
        Return GetVisibleMessages().Where(Function(v) v.IsUnread).Count()
    End Function

    ''' <summary>
    ''' Returns the unread notes that have not been reported to the user yet and
    ''' marks them as reported (persisted). Used for the once-only launch
    ''' messages and the red-dot indicator after the window was closed.
    ''' </summary>
    Public Function TakeMessagesToAnnounce() As List(Of AuthorMessageView)
        Dim candidates As List(Of AuthorMessageView) = GetVisibleMessages().Where(Function(v) v.IsUnread).ToList()
        SyncLock _lock
            ' Preview views carry the prefixed id, so their reported state is separate from a
            ' live note with the same id.
            candidates.RemoveAll(Function(v) _notifiedIds.Contains(v.Id))
            ' Returning here avoids rewriting the state file when nothing new is reported.
            If candidates.Count = 0 Then
                Return candidates
            End If
            For Each past As AuthorMessageView In candidates
                _notifiedIds.Add(past.Id)
            Next
            SaveStateLocked()
        End SyncLock
        Return candidates
    End Function

    ''' <summary>
    ''' True if there is an unread note that has not been reported yet, without
    ''' marking anything as reported.
    ''' </summary>
    Public Function HasMessagesToAnnounce() As Boolean
        Dim candidates As List(Of AuthorMessageView) = GetVisibleMessages().Where(Function(v) v.IsUnread).ToList()
        SyncLock _lock
            ' Same selection as TakeMessagesToAnnounce, but nothing is marked or saved.
            Return candidates.Any(Function(v) Not _notifiedIds.Contains(v.Id))
        End SyncLock
    End Function

    ''' <summary>
    ''' Marks one note as read (called when the user opens it).
    ''' </summary>
    Public Sub MarkRead(messageId As String)
        ' Expects the view id, including the preview prefix for drafts, because that is the
        ' key for read state.
        If String.IsNullOrEmpty(messageId) Then
            Return
        End If
        Dim added As Boolean
        SyncLock _lock
            added = _readIds.Add(messageId)
            If added Then
                ' Opening a note also counts as reporting it, so it is never announced
                ' afterwards.
                _notifiedIds.Add(messageId)
                SaveStateLocked()
            End If
        End SyncLock
        If added Then
            RaiseEvent ReadStateChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Marks everything currently visible as read.
    ''' </summary>
    Public Sub MarkAllRead()
        ' Notified ids added here are written only when some read mark also changed. Otherwise
        ' they reach the file at the next save.
        Dim ids As List(Of String) = GetVisibleMessages().Select(Function(v) v.Id).ToList()
        Dim changed As Boolean
        SyncLock _lock
            For Each messageId As String In ids
                If _readIds.Add(messageId) Then
                    changed = True
                End If
                _notifiedIds.Add(messageId)
            Next
            If changed Then
                SaveStateLocked()
            End If
        End SyncLock
        If changed Then
            RaiseEvent ReadStateChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Builds the view for one live message. Returns Nothing if the message is
    ''' incomplete or fails its visibility filters and must not be shown at all.
    ''' A broken link only hides the link button.
    ''' </summary>
    Private Function TryCreateView(message As AuthorMessage, myCallsign As String, currentBuild As Long, today As Date) As AuthorMessageView
        ' A note with no id or title is hidden for users. The preview path reports the same
        ' case as a problem.
        If String.IsNullOrWhiteSpace(message.Id) OrElse String.IsNullOrWhiteSpace(message.Title) Then
            Return Nothing
        End If

        Dim publishedDate As Date
        ' The date is required, and only the exact yyyy-MM-dd form is accepted.
        If Not TryParseDate(message.Date, publishedDate) Then
            Return Nothing
        End If

        ' showFrom/expires are date-only strings and daily granularity decides.
        Dim showFrom As Date
        If Not String.IsNullOrWhiteSpace(message.ShowFrom) Then
            ' An unparsable showFrom hides the note rather than showing it early.
            If Not TryParseDate(message.ShowFrom, showFrom) Then
                Return Nothing
            End If
            ' showFrom is inclusive: the note appears on that day itself.
            If today < showFrom Then
                Return Nothing
            End If
        End If

        Dim expires As Date
        If Not String.IsNullOrWhiteSpace(message.Expires) Then
            If Not TryParseDate(message.Expires, expires) Then
                Return Nothing
            End If
            ' expires is exclusive: the note is already hidden on the expires day.
            If today >= expires Then
                Return Nothing
            End If
        End If

        ' MinBuild and MaxBuild are inclusive bounds; a missing bound leaves that side open.
        If message.MinBuild.HasValue AndAlso currentBuild < message.MinBuild.Value Then
            Return Nothing
        End If
        If message.MaxBuild.HasValue AndAlso currentBuild > message.MaxBuild.Value Then
            Return Nothing
        End If

        If Not IsAddressedTo(message.Callsigns, myCallsign) Then
            Return Nothing
        End If

        Dim linkText As String = ""
        Dim linkUrl As Uri = Nothing
        ' The result is ignored on purpose: an invalid link only leaves linkUrl empty, and the
        ' note is still shown.
        TryGetLink(message, linkText, linkUrl)

        ' The id is trimmed here and for the read lookup, so ids that differ only in
        ' surrounding spaces share one read state.
        Return New AuthorMessageView(message.Id.Trim(),
                                      publishedDate,
                                      (If(message.Category, "")).Trim(),
                                      message.Title.Trim(),
                                      NormalizeBody(message.Body),
                                      linkText,
                                      linkUrl,
                                      Not _readIds.Contains(message.Id.Trim()),
                                      False,
                                      "")
    End Function

    ''' <summary>
    ''' Builds the view for one note of the preview / draft file. Every problem the
    ''' live file merely skips silently is turned into a visible notice line here,
    ''' because the draft exists so the author can catch those before publishing:
    ''' missing fields, visibility gates (dates, build range, addressing list),
    ''' category and link problems. The view is marked as a preview (shows the
    ''' PREVIEW badge) and uses a prefixed id for its read state.
    ''' </summary>
    ''' <param name="liveIds">Ids of all currently live notes, for the duplicate check.</param>
    Private Function CreatePreviewView(message As AuthorMessage, previewIndex As Integer, myCallsign As String, currentBuild As Long, today As Date, liveIds As HashSet(Of String)) As AuthorMessageView
        Dim warnings As New List(Of String)()
        ' This is a display format for the current culture, not the file's yyyy-MM-dd format.
        Dim dateText As String = "MMM d, yyyy"

        Dim id As String = (If(message.Id, "")).Trim()
        If id.Length = 0 Then
            warnings.Add("Problem: missing id, so users would not see this note.")
            ' The index keeps placeholder ids distinct, so several drafts without an id all
            ' survive the dedup in GetVisibleMessages.
            id = "(no id " & previewIndex.ToString(CultureInfo.InvariantCulture) & ")"
        ElseIf liveIds.Contains(id) Then
            warnings.Add("Problem: this id is already used in messages.json. Give the note a new id.")
        End If

        Dim title As String = (If(message.Title, "")).Trim()
        If title.Length = 0 Then
            warnings.Add("Problem: missing title, so users would not see this note.")
            title = "(no title)"
        End If

        Dim publishedDate As Date
        If Not TryParseDate(message.Date, publishedDate) Then
            warnings.Add("Problem: date is missing or not yyyy-MM-dd, so users would not see this note.")
            ' Today is used instead so the draft can still be sorted and shown.
            publishedDate = today
        End If

        Dim showFrom As Date
        If Not String.IsNullOrWhiteSpace(message.ShowFrom) Then
            If Not TryParseDate(message.ShowFrom, showFrom) Then
                warnings.Add("Problem: showFrom is not yyyy-MM-dd, so users would not see this note.")
            ElseIf today < showFrom Then
                warnings.Add("Hidden from users until " & showFrom.ToString(dateText, CultureInfo.CurrentCulture) & ".")
            End If
        End If

        Dim expires As Date
        If Not String.IsNullOrWhiteSpace(message.Expires) Then
            If Not TryParseDate(message.Expires, expires) Then
                warnings.Add("Problem: expires is not yyyy-MM-dd, so users would not see this note.")
            ElseIf today >= expires Then
                warnings.Add("Problem: already expired, so users would not see this note.")
            Else
                warnings.Add("Disappears on " & expires.ToString(dateText, CultureInfo.CurrentCulture) & ".")
            End If
        Else
            warnings.Add("No expires date: stays until removed from the file.")
        End If

        If message.MinBuild.HasValue OrElse message.MaxBuild.HasValue Then
            Dim buildRangeText As String = "Only builds " &
                If(message.MinBuild.HasValue, message.MinBuild.Value.ToString(CultureInfo.InvariantCulture), "(any)") &
                " to " &
                If(message.MaxBuild.HasValue, message.MaxBuild.Value.ToString(CultureInfo.InvariantCulture), "(any)")
            ' Must stay in step with the build gates in TryCreateView, or the warning would
            ' disagree with what users see.
            Dim isBuildOutside As Boolean = (message.MinBuild.HasValue AndAlso currentBuild < message.MinBuild.Value) OrElse
                                            (message.MaxBuild.HasValue AndAlso currentBuild > message.MaxBuild.Value)
            warnings.Add(buildRangeText & If(isBuildOutside, " (not this build).", "."))
        End If

        ' A list of only blank entries counts as unrestricted, the same as in IsAddressedTo,
        ' so no warning is shown for it.
        If message.Callsigns IsNot Nothing AndAlso message.Callsigns.Any(Function(c) Not String.IsNullOrWhiteSpace(c)) Then
            Dim callsignText As String = String.Join(", ", message.Callsigns.
                Where(Function(c) Not String.IsNullOrWhiteSpace(c)).Select(Function(c) c.Trim()))
            warnings.Add("Only for " & callsignText & If(IsAddressedTo(message.Callsigns, myCallsign), ".", " (not you)."))
        End If

        Dim categoryText As String = (If(message.Category, "")).Trim()
        ' The category check ignores case. The live path accepts any category unchanged and
        ' gives special emphasis only to Important.
        If categoryText.Length > 0 AndAlso Not {"News", "Beta", ImportantCategory, "Notice"}.Contains(categoryText, StringComparer.OrdinalIgnoreCase) Then
            warnings.Add("Category """ & categoryText & """ is not News, Beta, Important or Notice; it is shown as written.")
        End If

        Dim linkText As String = ""
        Dim linkUrl As Uri = Nothing
        If Not TryGetLink(message, linkText, linkUrl) Then
            warnings.Add("Problem: the link is not a valid https:// address, so its button is not shown.")
        End If

        ' The prefix keeps the draft's read state apart from a live note with the same id.
        ' PruneStateToCurrentIds builds the same form.
        Dim previewId As String = PreviewIdPrefix & id
        Return New AuthorMessageView(previewId,
                                      publishedDate,
                                      categoryText,
                                      title,
                                      NormalizeBody(message.Body),
                                      linkText,
                                      linkUrl,
                                      Not _readIds.Contains(previewId),
                                      True,
                                      String.Join(vbCrLf, warnings))
    End Function

    ''' <summary>
    ''' Validates and extracts the optional link. A missing link is not an error;
    ''' only a non-empty url that is not a valid https:// address is, and then
    ''' False is returned.
    ''' </summary>
    Private Shared Function TryGetLink(message As AuthorMessage, ByRef linkText As String, ByRef linkUrl As Uri) As Boolean
        linkText = ""
        linkUrl = Nothing
        If message.Link Is Nothing OrElse String.IsNullOrWhiteSpace(message.Link.Url) Then
            Return True
        End If

        Dim url As Uri = Nothing
        ' Relative addresses fail TryCreate. Uri.Scheme is always lowercase, so a plain
        ' comparison with "https" is enough.
        If Not Uri.TryCreate(message.Link.Url.Trim(), UriKind.Absolute, url) OrElse url.Scheme <> Uri.UriSchemeHttps Then
            Return False
        End If
        linkUrl = url
        ' A valid url with a blank text still gets a button, labelled "Open link".
        linkText = If(String.IsNullOrWhiteSpace(message.Link.Text), "Open link", message.Link.Text.Trim())
        Return True
    End Function

    ''' <summary>
    ''' Normalizes the note body's line endings to CRLF for multi-line display.
    ''' </summary>
    Private Shared Function NormalizeBody(body As String) As String
        ' CRLF is folded to LF first so existing pairs do not become CR CR LF. For example,
        ' "a" CRLF "b" LF "c" becomes "a" CRLF "b" CRLF "c". A lone CR is left as it is.
        Return (If(body, "")).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
    End Function

    ''' <summary>
    ''' Parses a yyyy-MM-dd date; anything else fails.
    ''' </summary>
    Private Shared Function TryParseDate(value As String, ByRef result As Date) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If
        ' The format is exact: a single-digit month or day, or a time part, fails.
        Return Date.TryParseExact(value.Trim(), DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

    ''' <summary>
    ''' True if the note is addressed to the local user: no callsigns means all
    ''' users, otherwise an exact match or, for a missing SSID in the list, a match
    ''' of the base callsign. A missing local callsign matches nothing in a
    ''' restricted list.
    ''' </summary>
    Private Shared Function IsAddressedTo(callsigns As List(Of String), myCallsign As String) As Boolean
        ' Null, empty or all-blank lists address everyone, including users without a callsign.
        If callsigns Is Nothing OrElse Not callsigns.Any(Function(c) Not String.IsNullOrWhiteSpace(c)) Then
            Return True
        End If

        Dim normalized As String = NormalizeCallsign(myCallsign)
        ' A missing local callsign matches no restricted list.
        If normalized.Length = 0 Then
            Return False
        End If
        ' The base is everything before the first hyphen. For example, "X-9" gives "X".
        Dim baseCallsign As String = normalized.Split("-"c)(0)
        For Each rawCallsign As String In callsigns
            Dim candidate As String = NormalizeCallsign(rawCallsign)
            If candidate.Length = 0 Then
                Continue For
            End If
            ' An entry with an SSID must match exactly, so "X-9" does not match "X-7". An
            ' entry without one matches the base on any SSID, so "X" matches "X-7".
            If candidate.Contains("-") Then
                If candidate = normalized Then
                    Return True
                End If
            Else
                If candidate = baseCallsign Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Normalizes a callsign for the addressing check: trimmed, "0" instead of
    ''' the slashed zero "Ø", uppercase, and a bare "X-0" treated as just "X".
    ''' </summary>
    Private Shared Function NormalizeCallsign(callsign As String) As String
        Dim normalized As String = (If(callsign, "")).Trim().
            Replace("Ø", "0").
            ToUpperInvariant()
        ' "X-0" is only X itself
        If normalized.EndsWith("-0", StringComparison.Ordinal) Then
            normalized = normalized.Substring(0, normalized.Length - 2)
        End If
        Return normalized
    End Function

    Private Shared Function GetStateFilePath() As String
        ' Personal is the user's Documents folder.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), StateFileName)
    End Function

    ''' <summary>
    ''' Drops read and notified ids that no longer exist in the cache or preview,
    ''' so the local state file does not grow forever. Must be called with _lock held.
    ''' </summary>
    Private Sub PruneStateToCurrentIds()
        Dim currentIds As New HashSet(Of String)((From m As AuthorMessage In _cachedMessages
                                                  Where Not String.IsNullOrWhiteSpace(m.Id)
                                                  Select m.Id.Trim()), StringComparer.Ordinal)
        ' Preview ids carry the preview prefix, the same way view ids do.
        currentIds.UnionWith(From m As AuthorMessage In _previewMessages
                             Where Not String.IsNullOrWhiteSpace(m.Id)
                             Select PreviewIdPrefix & m.Id.Trim())
        ' A note that leaves both files loses its read and reported marks. If it comes back
        ' later, it shows as unread and is announced again.
        _readIds.RemoveWhere(Function(id) Not currentIds.Contains(id))
        _notifiedIds.RemoveWhere(Function(id) Not currentIds.Contains(id))
    End Sub

    ''' <summary>
    ''' Loads the cached file and the read/notified state from disk, called once
    ''' from the constructor.
    ''' </summary>
    Private Sub LoadState()
        Dim path As String = GetStateFilePath()
        ' Without a state file the service starts with an empty cache and no read marks.
        If Not File.Exists(path) Then
            Return
        End If
        Try
            Dim json As String = File.ReadAllText(path, Encoding.UTF8)
            If String.IsNullOrWhiteSpace(json) Then
                Return
            End If
            Dim state As AuthorMessageState = JsonConvert.DeserializeObject(Of AuthorMessageState)(json, CreateJsonSettings())
            If state Is Nothing Then
                Return
            End If
            SyncLock _lock
                If state.CachedMessages IsNot Nothing Then
                    ' Null entries are removed here too, matching what ParseServerFile does
                    ' for downloads.
                    state.CachedMessages.RemoveAll(Function(m) m Is Nothing)
                    ' The cached notes from disk are not checked again here, but TryCreateView
                    ' still applies every visibility filter when they are displayed.
                    _cachedMessages = state.CachedMessages
                End If
                If state.ReadIds IsNot Nothing Then
                    _readIds.UnionWith(state.ReadIds)
                End If
                If state.NotifiedIds IsNot Nothing Then
                    _notifiedIds.UnionWith(state.NotifiedIds)
                End If
                ' Restoring the validator lets the first check after launch be a conditional
                ' request.
                _lastModified = If(state.LastModified, "")
            End SyncLock
        Catch ex As Exception
            ' An unreadable state file is only logged; the service then keeps whatever was
            ' loaded before the failure, and the next save overwrites the file.
            functions.Log("AuthorMessages: could not read PinPointAuthorMessages.json: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the state file. Must be called with _lock held.
    ''' </summary>
    Private Sub SaveStateLocked()
        Try
            Dim state As New AuthorMessageState() With {
                .CachedMessages = _cachedMessages,
                .ReadIds = _readIds.ToList(),
                .NotifiedIds = _notifiedIds.ToList(),
                .LastModified = _lastModified
            }
            Dim json As String = JsonConvert.SerializeObject(state, Newtonsoft.Json.Formatting.Indented, CreateJsonSettings())
            ' The whole file is rewritten on every save.
            File.WriteAllText(GetStateFilePath(), json, Encoding.UTF8)
        Catch ex As Exception
            functions.Log("AuthorMessages: could not save PinPointAuthorMessages.json: " & ex.Message)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock _lock
            If _isDisposed Then
                Return
            End If
            _isDisposed = True
            If _timer IsNot Nothing Then
                ' A callback that is already running still finishes; its ScheduleNext then
                ' sees _isDisposed and leaves the disposed timer alone.
                _timer.Dispose()
                _timer = Nothing
            End If
        End SyncLock
    End Sub

End Class
