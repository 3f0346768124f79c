Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Keeps two maps from hex code to description, one for pinned and one for muted aircraft. The maps
''' are read once from a JSON file, rewritten in full after every change, and the Changed event is
''' raised after each write. SetPinned and SetMuted call EnsureLoaded, but the lookups and getters
''' do not, so callers must load first or they will see empty lists. Pinning removes a hex from the
''' muted map and muting removes it from the pinned map, so a hex is in at most one list.
''' AdsbListEntry carries entries both to the file and to callers.
''' </summary>
Public NotInheritable Class AdsbListEntry
    Public Sub New()
        Hex = String.Empty
        Description = String.Empty
    End Sub

    Public Property Hex As String
    Public Property Description As String

    'Wird nicht serialisiert - die Listenzugehoerigkeit ist beim Muten/Entmuten bekannt.
    <JsonIgnore> Public Property IsMuted As Boolean
End Class

''Pinnt bzw. muted einzelne Flugzeuge anhand ihres Hex-Codes aus dem ADSB.-Layer.
Public NotInheritable Class AdsbAircraftLists
    Private Const FileName As String = "PinPointAdsbAircraft.json"

    'Schluessel = Hex in Kleinschrift, Wert = Anzeigename.
    'StringComparer.Ordinal = Case-sensitive, Hex soll exakt gleich geschrieben sein.
    Private ReadOnly _pinned As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly _muted As New Dictionary(Of String, String)(StringComparer.Ordinal)

    ''' <summary>
    ''' Starts false, so the first EnsureLoaded call reads the file.
    ''' </summary>
    Private _isLoaded As Boolean

    ''Wird nach jeder Aenderung an einer der Listen ausgeloest
    Public Event Changed()

    Public Shared Function GetFilePath() As String
        Return DataLocationService.GetFilePath(FileName)
    End Function

    Public Sub EnsureLoaded()
        If _isLoaded Then Return
        ' This is set before the read, so a missing or broken file is never read again and the
        ' next Save overwrites it with what is in memory.
        _isLoaded = True

        Try
            Dim filePath = GetFilePath()
            If Not File.Exists(filePath) Then Return

            Dim fileContents = JsonConvert.DeserializeObject(Of FileContents)(File.ReadAllText(filePath, Encoding.UTF8))
            If fileContents Is Nothing Then Return

            For Each entry In fileContents.Pinned
                If entry Is Nothing OrElse String.IsNullOrEmpty(entry.Hex) Then Continue For
                ' Only loading lowercases the keys. Set, lookup and remove use the hex exactly as
                ' passed with ordinal comparison, so "A1B2" and "a1b2" are separate keys. For a
                ' duplicate hex, the last description in the file wins, and a null description
                ' becomes an empty string.
                _pinned(entry.Hex.ToLowerInvariant()) = If(entry.Description, String.Empty)
            Next

            'Pin gewinnt bei einem theoretischen Doppeleintrag.
            For Each entry In fileContents.Muted
                If entry Is Nothing OrElse String.IsNullOrEmpty(entry.Hex) Then Continue For
                ' A hex that is in both lists stays only pinned.
                If _pinned.ContainsKey(entry.Hex.ToLowerInvariant()) Then Continue For
                _muted(entry.Hex.ToLowerInvariant()) = If(entry.Description, String.Empty)
            Next
        Catch ex As Exception
            ' Entries read before the failure stay in memory.
            Log("AdsbAircraftLists.EnsureLoaded failed (starting with empty lists): " & ex.Message)
        End Try
    End Sub

    Public Function IsPinned(hex As String) As Boolean
        Return _pinned.ContainsKey(hex)
    End Function

    Public Function IsMuted(hex As String) As Boolean
        Return _muted.ContainsKey(hex)
    End Function

    ''' <summary>
    ''' Example: for a muted "abc", SetPinned("abc", "X", True) drops it from muted, maps "abc" to
    ''' "X" in pinned, writes the file and raises Changed. Unpinning a hex that is not pinned does
    ''' neither.
    ''' </summary>
    Public Sub SetPinned(hex As String, description As String, isPinned As Boolean)
        EnsureLoaded()
        If isPinned Then
            _muted.Remove(hex)
            _pinned(hex) = If(description, String.Empty)
        ElseIf Not _pinned.Remove(hex) Then
            Return 'Fehlt bereits, nichts zu tun
        End If
        SaveAndNotify()
    End Sub

    ''' <summary>
    ''' This mirrors SetPinned: muting drops the hex from pinned, and unmuting a hex that is absent
    ''' returns without saving or notifying.
    ''' </summary>
    Public Sub SetMuted(hex As String, description As String, isMuted As Boolean)
        EnsureLoaded()
        If isMuted Then
            _pinned.Remove(hex)
            _muted(hex) = If(description, String.Empty)
        ElseIf Not _muted.Remove(hex) Then
            Return 'Fehlt bereits, nichts zu tun
        End If
        SaveAndNotify()
    End Sub

    Public Function GetPinnedHexes() As List(Of String)
        ' Returns a copy, so callers may change the list without touching the map.
        Return New List(Of String)(_pinned.Keys)
    End Function

    Public Function GetMutedHexes() As List(Of String)
        Return New List(Of String)(_muted.Keys)
    End Function

    ''Alle Eintraege beider Listen, IsMuted steuert die Liste.
    Public Function GetEntries() As List(Of AdsbListEntry)
        Dim entries As New List(Of AdsbListEntry)
        For Each entry In _pinned
            entries.Add(New AdsbListEntry() With {.Hex = entry.Key, .Description = entry.Value, .IsMuted = False})
        Next
        For Each entry In _muted
            entries.Add(New AdsbListEntry() With {.Hex = entry.Key, .Description = entry.Value, .IsMuted = True})
        Next
        Return entries
    End Function

    Private Sub SaveAndNotify()
        ' Save handles its own errors, so Changed is raised even when writing failed.
        Save()
        RaiseEvent Changed()
    End Sub

    Public Sub Save()
        Try
            Dim fileContents As New FileContents()
            For Each entry In _pinned
                fileContents.Pinned.Add(New AdsbListEntry() With {.Hex = entry.Key, .Description = entry.Value})
            Next
            For Each entry In _muted
                fileContents.Muted.Add(New AdsbListEntry() With {.Hex = entry.Key, .Description = entry.Value})
            Next

            Dim filePath = GetFilePath()
            Dim tempPath = filePath & ".tmp"
            ' The full text goes to a temporary file first, so the old file is removed only after
            ' the new content is complete.
            File.WriteAllText(tempPath, JsonConvert.SerializeObject(fileContents, Formatting.Indented), Encoding.UTF8)
            ' File.Move throws if the target exists, which is why the old file is deleted first.
            If File.Exists(filePath) Then File.Delete(filePath)
            File.Move(tempPath, filePath)
        Catch ex As Exception
            Log("AdsbAircraftLists.Save failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This is the JSON file layout. The constructor supplies empty lists, so a file with a missing
    ''' key still yields an empty list.
    ''' </summary>
    Friend NotInheritable Class FileContents
        Public Sub New()
            Pinned = New List(Of AdsbListEntry)()
            Muted = New List(Of AdsbListEntry)()
        End Sub

        Public Property Pinned As List(Of AdsbListEntry)
        Public Property Muted As List(Of AdsbListEntry)
    End Class
End Class
