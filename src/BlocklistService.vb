Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

''' <summary>
''' Holds the user's personal block list and decides whether a heard call sign is blocked.
''' The list is saved to disk, so it survives restarts.
'''
''' A plain entry matches only its exact call sign and SSID; the "all SSIDs" flag on an entry
''' widens it to the whole base call sign with any SSID. K0JCH-0 is stored as K0JCH.
''' </summary>
Friend NotInheritable Class BlocklistService
    ''' <summary>
    ''' The constructor is private and the members are all Shared, so the class is used without ever
    ''' being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Load and Save both resolve this name through DataLocationService.GetFilePath, so they read
    ''' and write the same file.
    ''' </summary>
    Private Const FileName As String = "PinPointBlocklist.json"

    ''' <summary>The shape a call sign must have to be stored in the list.</summary>
    Private Shared ReadOnly CallsignPattern As New Regex("^[A-Z0-9][A-Z0-9-]{0,14}$", RegexOptions.CultureInvariant)
    ''' <summary>PinPoint's own gateway pseudo call signs.</summary>
    Private Shared ReadOnly GatewayCallsigns() As String = {"WLNK", "SMS", "EMAIL", "EMAIL-2"}

    ''' <summary>
    ''' Every read or write of _entries and _hasUnsavedHits happens inside SyncLock on this object.
    ''' Callers outside the class only ever receive copies of the stored entries.
    ''' </summary>
    Private Shared ReadOnly EntriesLock As New Object()
    ''' <summary>
    ''' Load swaps in a whole new list object; every other member changes this list in place.
    ''' </summary>
    Private Shared _entries As New List(Of BlocklistEntry)
    ''' <summary>
    ''' Only TryRecordBlock sets this flag. Any successful Save clears it, and so does Load.
    ''' </summary>
    Private Shared _hasUnsavedHits As Boolean

    ''' <summary>Raised (on whatever thread) whenever the list changes. A throwing handler only
    ''' writes to the log.</summary>
    Friend Shared Event Changed As EventHandler

    ''' <summary>
    ''' Cleans a call sign: upper case, trailing -0 removed, Ø standing for 0.
    ''' </summary>
    Friend Shared Function Normalize(ByVal callsign As String) As String
        ' Nothing becomes empty. Upper-casing runs before the replace, so a lower-case ø also ends
        ' up as 0. Example: " k0jch-0 " becomes "K0JCH-0" and then "K0JCH".
        Dim result As String = If(callsign, String.Empty).Trim().ToUpperInvariant().Replace("Ø", "0")
        ' Only a final "-0" is cut, so "K0JCH-10" is left unchanged.
        If result.EndsWith("-0", StringComparison.Ordinal) Then
            result = result.Substring(0, result.Length - 2)
        End If
        Return result
    End Function

    ''' <summary>
    ''' The base of a call sign - the part before the hyphen that marks the SSID.
    ''' </summary>
    Friend Shared Function GetBaseCallsign(ByVal callsign As String) As String
        Dim result As String = Normalize(callsign)
        ' The split is at the first hyphen. "K0JCH-7" gives "K0JCH", and a call sign with no
        ' hyphen is returned whole.
        Dim hyphenAt As Integer = result.IndexOf("-"c)
        If hyphenAt < 0 Then Return result
        Return result.Substring(0, hyphenAt)
    End Function

    ''' <summary>True if the call sign is one of PinPoint's own gateways.</summary>
    Friend Shared Function IsGateway(ByVal callsign As String) As Boolean
        ' The check runs on the normalised text, so " email-2 " counts as a gateway.
        Return GatewayCallsigns.Contains(Normalize(callsign))
    End Function

    ''' <summary>
    ''' Returns an empty string if the call sign can be added to the list, or a ready-to-show
    ''' reason it cannot.
    ''' </summary>
    Friend Shared Function GetRefusalReason(ByVal callsign As String) As String
        ' The checks run in a fixed order (empty, shape, own call sign, group server), and the
        ' first one that fails supplies the message.
        Dim clean As String = Normalize(callsign)
        If clean = String.Empty Then Return "Enter a call sign."
        ' The cleaned text must be 1 to 15 characters: a letter or digit first, then letters,
        ' digits or hyphens. "N0CALL-7" passes; "N0 CALL" fails on the space.
        If Not CallsignPattern.IsMatch(clean) Then
            Return "A call sign can only contain letters, numbers and a dash, for example N0CALL-7."
        End If
        ' Base call signs are compared, so every SSID of the user's call is refused. With K0JCH-9
        ' in settings, K0JCH-5 is refused too.
        If IsOwnCallsign(clean) Then Return "That is your own call sign, so it can't be blocked."
        If AnsrvrProtocol.IsServerCallsign(clean) Then
            Return "ANSRVR can't be blocked, because joining and leaving groups would stop working. To silence a group, mute it or leave it."
        End If
        Return String.Empty
    End Function

    Private Shared Function IsOwnCallsign(ByVal callsign As String) As Boolean
        ' When no own call sign is set, the base is empty and no call sign counts as the user's
        ' own.
        Dim [myBase] As String = GetBaseCallsign(My.Settings.aprsMyCallsign)
        Return [myBase] <> String.Empty AndAlso GetBaseCallsign(callsign) = [myBase]
    End Function

    ''' <summary>Tests whether an entry catches a given station - an all-SSIDs entry the whole
    ''' base call sign, a plain entry only its exact SSID.</summary>
    Friend Shared Function Matches(ByVal entry As BlocklistEntry, ByVal callsign As String) As Boolean
        ' Stored call signs are already normalised by Add, Update and Load, so only the incoming
        ' call sign needs cleaning here.
        If entry Is Nothing Then Return False
        ' An all-SSIDs entry K0JCH catches K0JCH and K0JCH-7. A plain K0JCH-7 catches only that
        ' SSID. A plain K0JCH also catches K0JCH-0, because the -0 is stripped.
        If entry.IsAllSsids Then
            Return GetBaseCallsign(callsign) = entry.Callsign
        End If
        Return Normalize(callsign) = entry.Callsign
    End Function

    ''' <summary>A snapshot of the list, in call sign order.</summary>
    Friend Shared Function GetEntries() As List(Of BlocklistEntry)
        SyncLock EntriesLock
            ' Copies keep callers from changing stored entries. Ordinal order sorts digits before
            ' letters.
            Return _entries.Select(Function(e) e.Copy()).OrderBy(Function(e) e.Callsign, StringComparer.Ordinal).ToList()
        End SyncLock
    End Function

    ''' <summary>Finds the entry that blocks a station, or Nothing. A call sign that cannot exist
    ''' in the list is answered on the spot without taking the lock.</summary>
    Friend Shared Function FindEntry(ByVal callsign As String) As BlocklistEntry
        ' A call sign that would be refused for adding is never reported as blocked, even when a
        ' stored entry would match it.
        If GetRefusalReason(callsign) <> String.Empty Then Return Nothing
        SyncLock EntriesLock
            ' The first match in stored order wins, and it is returned as a copy.
            Return _entries.FirstOrDefault(Function(e) Matches(e, callsign))?.Copy()
        End SyncLock
    End Function

    ''' <summary>
    ''' Records that a blocked station was caught. Returns False when nothing was blocked.
    ''' </summary>
    Friend Shared Function TryRecordBlock(ByVal callsign As String) As Boolean
        ' The same refusal rule applies, so the user's own and the group server's call signs are
        ' never counted as blocked.
        If GetRefusalReason(callsign) <> String.Empty Then Return False
        SyncLock EntriesLock
            Dim entry As BlocklistEntry = _entries.FirstOrDefault(Function(e) Matches(e, callsign))
            If entry Is Nothing Then Return False
            ' The counter stops at Integer.MaxValue instead of overflowing.
            If entry.HitCount < Integer.MaxValue Then entry.HitCount += 1
            ' The stored entry changes in memory only. The flag lets SaveIfChanged write it later.
            entry.LastBlockedAt = DateTime.Now
            _hasUnsavedHits = True
        End SyncLock
        ' The event is raised after the lock is released, so handlers run without holding
        ' EntriesLock.
        RaiseChanged()
        Return True
    End Function

    ''' <summary>Adds a call sign, or merges it into an existing entry that covers it.
    ''' Returns the save result.</summary>
    Friend Shared Function Add(ByVal callsign As String, ByVal isAllSsids As Boolean, ByVal note As String) As Boolean
        Dim refusal As String = GetRefusalReason(callsign)
        ' The refusal text becomes the exception message, which ReportFailure shows to the user as
        ' it stands.
        If refusal <> String.Empty Then Throw New ArgumentException(refusal, NameOf(callsign))

        SyncLock EntriesLock
            ' An all-SSIDs entry is stored under its base call sign: adding K0JCH-7 with all SSIDs
            ' stores K0JCH.
            AddLocked(New BlocklistEntry With {
                .Callsign = If(isAllSsids, GetBaseCallsign(callsign), Normalize(callsign)),
                .IsAllSsids = isAllSsids,
                .Note = If(note, String.Empty).Trim()})
        End SyncLock
        ' Save runs even when AddLocked only merged into an existing entry. A False result still
        ' leaves the in-memory change in place.
        Dim isSaved As Boolean = Save()
        RaiseChanged()
        Return isSaved
    End Function

    ''' <summary>Replaces the details of an existing entry, found again by value since the caller
    ''' may be holding a stale copy. Collapses any entries the change would duplicate.</summary>
    Friend Shared Function Update(ByVal original As BlocklistEntry, ByVal callsign As String,
                                  ByVal isAllSsids As Boolean, ByVal note As String) As Boolean
        Dim refusal As String = GetRefusalReason(callsign)
        If refusal <> String.Empty Then Throw New ArgumentException(refusal, NameOf(callsign))

        SyncLock EntriesLock
            ' The stored entry is found by call sign and flag, not by reference, because original
            ' may be a copy taken from GetEntries.
            Dim existing As BlocklistEntry = FindStoredLocked(original)
            ' The copy carries over the hit count and dates. If the original is gone, a fresh
            ' entry is built, so Update behaves like Add.
            Dim updated As BlocklistEntry = If(existing IsNot Nothing, existing.Copy(), New BlocklistEntry())
            ' The old entry is removed first so AddLocked cannot merge the entry into its own
            ' former self. Changing plain K0JCH-7 to all-SSIDs K0JCH then folds any other K0JCH
            ' entries into it.
            If existing IsNot Nothing Then _entries.Remove(existing)

            updated.Callsign = If(isAllSsids, GetBaseCallsign(callsign), Normalize(callsign))
            updated.IsAllSsids = isAllSsids
            updated.Note = If(note, String.Empty).Trim()
            AddLocked(updated)
        End SyncLock
        Dim isSaved As Boolean = Save()
        RaiseChanged()
        Return isSaved
    End Function

    ''' <summary>Removes entries, found again by value. Returns the save result.</summary>
    Friend Shared Function Remove(ByVal entries As IEnumerable(Of BlocklistEntry)) As Boolean
        SyncLock EntriesLock
            ' Each entry is found again by value, so stale copies still remove the stored entry.
            ' Entries already gone are skipped.
            For Each blocklistEntry As BlocklistEntry In entries
                Dim existing As BlocklistEntry = FindStoredLocked(blocklistEntry)
                If existing IsNot Nothing Then _entries.Remove(existing)
            Next
        End SyncLock
        ' Save runs even when nothing was removed.
        Dim isSaved As Boolean = Save()
        RaiseChanged()
        Return isSaved
    End Function

    Private Shared Function FindStoredLocked(ByVal entry As BlocklistEntry) As BlocklistEntry
        If entry Is Nothing Then Return Nothing
        ' Both fields must match: a plain K0JCH and an all-SSIDs K0JCH are separate entries.
        Return _entries.FirstOrDefault(
            Function(e) e.Callsign = entry.Callsign AndAlso e.IsAllSsids = entry.IsAllSsids)
    End Function

    ''' <summary>Adds a sanitised entry - an entry whose base is already covered by an all-SSIDs
    ''' entry, or that already exists, is merged into it, and adding an all-SSIDs entry folds the
    ''' entries it covers into itself.</summary>
    Private Shared Sub AddLocked(ByVal added As BlocklistEntry)
        ' The first check looks for an all-SSIDs entry on the added call sign's base. An existing
        ' all-SSIDs K0JCH absorbs a new plain K0JCH-7 or a second all-SSIDs K0JCH.
        Dim coveringEntry As BlocklistEntry =
            _entries.FirstOrDefault(Function(e) e.IsAllSsids AndAlso e.Callsign = GetBaseCallsign(added.Callsign))
        If coveringEntry Is Nothing Then
            ' Failing that, an identical entry (same call sign and flag) absorbs the duplicate.
            coveringEntry = _entries.FirstOrDefault(Function(e) e.Callsign = added.Callsign AndAlso e.IsAllSsids = added.IsAllSsids)
        End If

        If coveringEntry IsNot Nothing Then
            MergeInto(coveringEntry, added)
            ' A non-empty new note replaces the kept note; an empty one leaves the old note alone.
            If added.Note <> String.Empty Then coveringEntry.Note = added.Note
            Return
        End If

        ' This point is reached only when nothing covers the new entry. Example: plain K0JCH-1 (3
        ' hits) and K0JCH-7 (2 hits) plus a new all-SSIDs K0JCH with 0 hits end up as one K0JCH
        ' entry with 5 hits. It keeps the earliest AddedAt, the latest LastBlockedAt, and the
        ' first non-empty note if its own note is empty.
        If added.IsAllSsids Then
            For Each covered As BlocklistEntry In (From e In _entries
                                                   Where GetBaseCallsign(e.Callsign) = added.Callsign).ToList()
                MergeInto(added, covered)
                If added.Note = String.Empty Then added.Note = covered.Note
                _entries.Remove(covered)
            Next
        End If

        _entries.Add(added)
    End Sub

    Private Shared Sub MergeInto(ByVal kept As BlocklistEntry, ByVal other As BlocklistEntry)
        ' The sum is taken as Long and then capped, so two large counts give Integer.MaxValue
        ' instead of overflowing.
        kept.HitCount = CInt(Math.Min(CLng(kept.HitCount) + other.HitCount, Integer.MaxValue))
        If other.AddedAt < kept.AddedAt Then kept.AddedAt = other.AddedAt
        ' The later last-blocked time is kept. If kept has no time, any time from other is taken.
        If other.LastBlockedAt.HasValue AndAlso
                (Not kept.LastBlockedAt.HasValue OrElse other.LastBlockedAt.Value > kept.LastBlockedAt.Value) Then
            kept.LastBlockedAt = other.LastBlockedAt
        End If
    End Sub

    Private Shared Sub RaiseChanged()
        Try
            ' The sender is Nothing because the event is Shared. The exception is caught so a
            ' failing handler cannot turn an already saved Add, Update or Remove into an error for
            ' its caller.
            RaiseEvent Changed(Nothing, EventArgs.Empty)
        Catch ex As Exception
            log("!!BlocklistService.Changed handler failed: " & ex.Message)
        End Try
    End Sub

    Friend Shared Sub Load()
        Dim loadStatus As SafeFileLoadStatus
        Try
            Dim loaded As List(Of BlocklistEntry) = SafeFile.LoadJson(Of List(Of BlocklistEntry))(DataLocationService.GetFilePath(FileName), loadStatus)
            ' When LoadJson returns Nothing, the current list is kept unchanged.
            If loaded Is Nothing Then Return

            SyncLock EntriesLock
                ' Null entries and blank call signs are dropped. The remaining call signs are
                ' normalised but are not merged through AddLocked.
                _entries = loaded.Where(Function(e) e IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(e.Callsign)).ToList()
                For Each blocklistEntry As BlocklistEntry In _entries
                    blocklistEntry.Callsign = Normalize(blocklistEntry.Callsign)
                    If blocklistEntry.Note Is Nothing Then blocklistEntry.Note = String.Empty
                Next
                ' The list now matches the file, so there are no unsaved hits.
                _hasUnsavedHits = False
            End SyncLock
        Catch ex As Exception
            log("!!BlocklistService.Load: " & ex.Message)
            ' The failure is logged and shown as a warning in the events window; no exception
            ' reaches the caller.
            My.Forms.EventsList.Write("The block list could not be loaded, so no stations are blocked: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>Writes the last-blocked times the session collected, so they survive a restart.</summary>
    Friend Shared Sub SaveIfChanged()
        Dim hasChanged As Boolean
        SyncLock EntriesLock
            ' Only the flag is read under the lock. Save takes the lock again on its own.
            hasChanged = _hasUnsavedHits
        End SyncLock
        ' Only recorded hits set the flag, because Add, Update and Remove save straight away.
        If hasChanged Then Save()
    End Sub

    Private Shared Function Save() As Boolean
        Try
            SyncLock EntriesLock
                ' Serialising and writing both happen under the lock, so the file reflects one
                ' consistent list. The flag is cleared only after the write returns.
                Dim serialized As String = JsonConvert.SerializeObject(_entries, Formatting.Indented)
                SafeFile.WriteAllTextSafely(DataLocationService.GetFilePath(FileName), serialized, Encoding.UTF8)
                _hasUnsavedHits = False
            End SyncLock
            Return True
        Catch ex As Exception
            ' On a serialising or writing error the in-memory list stays as it is and the flag is
            ' not cleared.
            log("!!BlocklistService.Save: " & ex.Message)
            Return False
        End Try
    End Function
End Class
