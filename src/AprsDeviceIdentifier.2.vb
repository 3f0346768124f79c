' Identifies APRS equipment from a JSON database, either by a packet's destination (tocall) or by
' the characters that frame a Mic-E information field. The constructor parses the file once and
' splits its three sections into lookup tables. Exact tocalls go into a dictionary and wildcard
' tocalls into buckets keyed by their literal leading characters. New-style two-character Mic-E
' suffixes go into a dictionary and legacy Mic-E codes into two ordered lists. IdentifyByTocall
' and IdentifyMicE only read these tables, returning Nothing when no entry matches, and a failed
' load leaves every table empty.
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class AprsDeviceIdentifier

    ''' <summary>
    ''' One tocall pattern that holds at least one of the wildcard characters ?, n or *, stored with
    ''' its device so it can be tested against a destination in database order.
    ''' </summary>
    Private NotInheritable Class WildcardEntry
        Public Pattern As String
        Public Device As AprsDevice
    End Class

    ''' <summary>
    ''' A legacy Mic-E code; Suffix is NullChar for entries that match on the prefix character
    ''' alone.
    ''' </summary>
    Private NotInheritable Class LegacyMicEEntry
        Public Prefix As Char
        Public Suffix As Char
        Public Device As AprsDevice
    End Class

    ''' <summary>
    ''' IdentifyByTocall probes wildcard bucket keys of at most this many leading destination
    ''' characters.
    ''' </summary>
    Private Const MaximumFixedPrefixLength As Integer = 5
    ''' <summary>
    ''' Characters skipped at the start of a Mic-E information field before the first and last
    ''' payload characters are examined.
    ''' </summary>
    Private Const MicEHeaderLength As Integer = 9
    Private Const MicENewStyleSuffixLength As Integer = 2

    ''' <summary>
    ''' Keyed by the full tocall for patterns with no wildcard character; ordinal comparison makes
    ''' keys case-sensitive, which is why lookups uppercase the destination first.
    ''' </summary>
    Private ReadOnly _exactTocalls As Dictionary(Of String, AprsDevice) =
        New Dictionary(Of String, AprsDevice)(StringComparer.Ordinal)
    ''' <summary>
    ''' Keyed by the characters before a pattern's first wildcard, so "APZ??" is filed under "APZ";
    ''' each list keeps database order.
    ''' </summary>
    Private ReadOnly _wildcardTocalls As Dictionary(Of String, List(Of WildcardEntry)) =
        New Dictionary(Of String, List(Of WildcardEntry))(StringComparer.Ordinal)
    Private ReadOnly _micESuffixes As Dictionary(Of String, AprsDevice) =
        New Dictionary(Of String, AprsDevice)(StringComparer.Ordinal)
    ''' <summary>
    ''' Searched before _legacyPrefixOnly, so a prefix-and-suffix code wins over a prefix-only code
    ''' with the same prefix.
    ''' </summary>
    Private ReadOnly _legacyWithSuffix As New List(Of LegacyMicEEntry)
    Private ReadOnly _legacyPrefixOnly As New List(Of LegacyMicEEntry)

    ''' <summary>
    ''' Each section is optional: a missing or non-object section arrives as Nothing and loads
    ''' nothing.
    ''' </summary>
    Friend Sub New(databasePath As String)
        Try
            Dim root As JObject = JObject.Parse(System.IO.File.ReadAllText(databasePath, System.Text.Encoding.UTF8))
            LoadTocalls(TryCast(root("tocalls"), JObject))
            LoadMicE(TryCast(root("mice"), JObject))
            LoadLegacyMicE(TryCast(root("micelegacy"), JObject))

            Log("AprsDeviceIdentifier: loaded " &
                (_exactTocalls.Count + _wildcardTocalls.Values.Sum(Function(entries) entries.Count)).ToString() &
                " tocalls, " & _micESuffixes.Count.ToString() & " Mic-E codes and " &
                (_legacyWithSuffix.Count + _legacyPrefixOnly.Count).ToString() &
                " legacy Mic-E codes from " & databasePath)
        Catch ex As Exception
            ' Emptying every table means a failure part-way through leaves no partial data, so
            ' lookups return Nothing instead of matching against half a database.
            _exactTocalls.Clear()
            _wildcardTocalls.Clear()
            _micESuffixes.Clear()
            _legacyWithSuffix.Clear()
            _legacyPrefixOnly.Clear()
            Log("!!Error in AprsDeviceIdentifier: could not read " & databasePath & ": " & ex.Message)
        End Try
    End Sub

    Private Sub LoadTocalls(section As JObject)
        If section Is Nothing Then Return

        For Each entry In section.Properties()
            Dim device As JObject = TryCast(entry.Value, JObject)
            If device Is Nothing Then Continue For

            Dim pattern As String = entry.Name
            ' Tocall entries carry no Mic-E suffix, hence the empty string.
            Dim identity As AprsDevice = CreateDevice(device, String.Empty)

            ' When the same exact tocall appears twice, the first one read is kept.
            If IsExactTocall(pattern) Then
                If Not _exactTocalls.ContainsKey(pattern) Then _exactTocalls(pattern) = identity
                Continue For
            End If

            ' "APnnn*" has the literal part "AP", so it is appended to the "AP" bucket after any
            ' earlier patterns sharing that prefix.
            Dim prefix As String = pattern.Substring(0, GetFixedPrefixLength(pattern))
            Dim entries As List(Of WildcardEntry) = Nothing
            If Not _wildcardTocalls.TryGetValue(prefix, entries) Then
                entries = New List(Of WildcardEntry)()
                _wildcardTocalls(prefix) = entries
            End If
            entries.Add(New WildcardEntry() With {.Pattern = pattern, .Device = identity})
        Next
    End Sub

    Private Sub LoadMicE(section As JObject)
        If section Is Nothing Then Return

        For Each entry In section.Properties()
            Dim suffix As String = entry.Name
            ' Names that are not exactly two characters are ignored, as are repeats; the suffix
            ' string is also stored in the device.
            If suffix.Length <> MicENewStyleSuffixLength OrElse _micESuffixes.ContainsKey(suffix) Then
                Continue For
            End If

            Dim device As JObject = TryCast(entry.Value, JObject)
            If device IsNot Nothing Then _micESuffixes(suffix) = CreateDevice(device, suffix)
        Next
    End Sub

    Private Sub LoadLegacyMicE(section As JObject)
        If section Is Nothing Then Return

        For Each entry In section.Properties()
            Dim device As JObject = TryCast(entry.Value, JObject)
            If device Is Nothing Then Continue For

            Dim prefix As String = ReadText(device, "prefix")
            Dim suffix As String = ReadText(device, "suffix")
            ' Entries without a single-character prefix are skipped; a suffix of any length other
            ' than one makes the entry prefix-only.
            If prefix.Length <> 1 Then Continue For

            If suffix.Length = 1 Then
                _legacyWithSuffix.Add(New LegacyMicEEntry() With {
                    .Prefix = prefix(0),
                    .Suffix = suffix(0),
                    .Device = CreateDevice(device, suffix)
                })
            Else
                _legacyPrefixOnly.Add(New LegacyMicEEntry() With {
                    .Prefix = prefix(0),
                    .Suffix = ControlChars.NullChar,
                    .Device = CreateDevice(device, String.Empty)
                })
            End If
        Next
    End Sub

    Private Shared Function CreateDevice(details As JObject, micESuffix As String) As AprsDevice
        Return New AprsDevice(ReadText(details, "vendor"), ReadText(details, "model"),
                              ReadText(details, "class"), ReadText(details, "os"), micESuffix)
    End Function

    ''' <summary>
    ''' A missing property reads as an empty string; any other token is rendered with
    ''' JToken.ToString.
    ''' </summary>
    Private Shared Function ReadText(details As JObject, name As String) As String
        Dim value As JToken = details(name)
        Return If(value Is Nothing, String.Empty, value.ToString())
    End Function

    ''' <summary>
    ''' Lookup order is exact match first, then wildcard buckets from the longest probed prefix down
    ''' to one character, returning the first matching pattern found.
    ''' </summary>
    Friend Function IdentifyByTocall(tocall As String) As AprsDevice
        If String.IsNullOrWhiteSpace(tocall) Then Return Nothing

        Dim destination As String = tocall.Trim().ToUpperInvariant()
        Dim vendorDelimiter As Integer = destination.IndexOf("-"c)
        ' Everything from the first hyphen on is dropped, so "APDW16-1" is looked up as "APDW16";
        ' a value starting with a hyphen becomes empty here.
        If vendorDelimiter >= 0 Then destination = destination.Substring(0, vendorDelimiter)
        If destination.Length = 0 Then Return Nothing

        Dim exactMatch As AprsDevice = Nothing
        If _exactTocalls.TryGetValue(destination, exactMatch) Then Return exactMatch

        ' For "APDW16" the buckets probed are "APDW1", "APDW", "APD", "AP" and "A", so patterns
        ' with a longer literal prefix are tried before shorter, more general ones.
        For maxPrefixLength As Integer = Math.Min(MaximumFixedPrefixLength, destination.Length) To 1 Step -1
            Dim candidates As List(Of WildcardEntry) = Nothing
            If _wildcardTocalls.TryGetValue(destination.Substring(0, maxPrefixLength), candidates) Then
                For Each candidate In candidates
                    If MatchesWildcard(candidate.Pattern, destination) Then Return candidate.Device
                Next
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' A field of nine characters or fewer returns Nothing, since the payload after the header
    ''' would be empty.
    ''' </summary>
    Friend Function IdentifyMicE(informationField As String) As AprsDevice
        If informationField Is Nothing OrElse informationField.Length <= MicEHeaderLength Then Return Nothing

        Dim payload As String = informationField.Substring(MicEHeaderLength)
        Dim legacyPrefix As Char = payload(0)

        ' A payload starting with X and ending with Y matches a legacy entry with prefix X and
        ' suffix Y; the length test stops a one-character payload from using its single character
        ' as both.
        For Each candidate In _legacyWithSuffix
            If payload.Length >= 2 AndAlso legacyPrefix = candidate.Prefix AndAlso
               payload(payload.Length - 1) = candidate.Suffix Then
                Return candidate.Device
            End If
        Next
        ' Reached only when no prefix-and-suffix code matched; the first entry with the same first
        ' character wins.
        For Each candidate In _legacyPrefixOnly
            If legacyPrefix = candidate.Prefix Then Return candidate.Device
        Next

        ' New-style codes are the last two payload characters, checked only after both legacy
        ' lists fail.
        If payload.Length >= MicENewStyleSuffixLength Then
            Dim suffix As String = payload.Substring(payload.Length - MicENewStyleSuffixLength)
            Dim newStyleDevice As AprsDevice = Nothing
            If _micESuffixes.TryGetValue(suffix, newStyleDevice) Then Return newStyleDevice
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' A pattern is exact when its fixed prefix spans the whole string, meaning it contains no ?, n
    ''' or *.
    ''' </summary>
    Private Shared Function IsExactTocall(pattern As String) As Boolean
        Return GetFixedPrefixLength(pattern) = pattern.Length
    End Function

    ''' <summary>
    ''' Returns the index of the first wildcard character, or the full length if there is none;
    ''' "APZ??" gives 3. Only a lowercase n counts, and destinations are uppercased before matching.
    ''' </summary>
    Private Shared Function GetFixedPrefixLength(pattern As String) As Integer
        For index As Integer = 0 To pattern.Length - 1
            Select Case pattern(index)
                Case "?"c, "n"c, "*"c
                    Return index
            End Select
        Next

        Return pattern.Length
    End Function

    ''' <summary>
    ''' ? matches any character, n any ASCII digit, and a trailing * any remaining text, including
    ''' none. Without a trailing *, lengths must be equal: "APnnn" matches "AP123" but not "AP1234",
    ''' while "APnnn*" matches both.
    ''' </summary>
    Private Shared Function MatchesWildcard(pattern As String, destination As String) As Boolean
        Dim hasTailWildcard As Boolean = pattern.Length > 0 AndAlso pattern(pattern.Length - 1) = "*"c
        Dim fixedLength As Integer = If(hasTailWildcard, pattern.Length - 1, pattern.Length)

        If hasTailWildcard Then
            If destination.Length < fixedLength Then Return False
        ElseIf destination.Length <> fixedLength Then
            Return False
        End If

        For index As Integer = 0 To fixedLength - 1
            Dim patternChar As Char = pattern(index)
            Dim destinationChar As Char = destination(index)
            If patternChar = "n"c Then
                If destinationChar < "0"c OrElse destinationChar > "9"c Then Return False
            ElseIf patternChar <> "?"c AndAlso patternChar <> destinationChar Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
