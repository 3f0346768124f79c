Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Identifies the vendor, model, class and operating system of a station from the information held in the
''' APRS device database, using the tocall (the destination address) and, for Mic-E position reports, the
''' Mic-E message codes. The device database is the aprsorg/aprs-devices database
''' (https://github.com/aprsorg/aprs-devices).
''' </summary>
Friend NotInheritable Class AprsDeviceIdentifier

    ''' <summary>
    ''' The longest fixed prefix used to look up tocall patterns that contain wildcard characters.
    ''' </summary>
    Private Const MaximumFixedPrefixLength As Integer = 5

    ''' <summary>
    ''' The number of characters at the start of a Mic-E information field that come before the status
    ''' text. See <see cref="IdentifyMicE"/>.
    ''' </summary>
    Private Const MicEHeaderLength As Integer = 9

    ''' <summary>
    ''' The number of characters at the end of the information field that hold a current Mic-E code.
    ''' </summary>
    Private Const MicENewStyleSuffixLength As Integer = 2

    ''' <summary>
    ''' Tocalls that contain no wildcard characters match exactly one destination address, so they are drawn
    ''' from this dictionary.
    ''' </summary>
    Private ReadOnly _exactTocalls As New Dictionary(Of String, AprsDevice)(StringComparer.Ordinal)

    ''' <summary>
    ''' Tocall patterns containing wildcard characters, grouped by their fixed prefix, up to
    ''' <see cref="MaximumFixedPrefixLength"/> characters long.
    ''' </summary>
    Private ReadOnly _wildcardTocalls As New Dictionary(Of String, List(Of WildcardEntry))(StringComparer.Ordinal)

    ''' <summary>
    ''' The vendor/model/class/OS information for each current (two-character) Mic-E code, arranged by code.
    ''' </summary>
    Private ReadOnly _micESuffixes As New Dictionary(Of String, AprsDevice)(StringComparer.Ordinal)

    ''' <summary>
    ''' Legacy Mic-E codes, identified by a single-character prefix and an optional single-character suffix.
    ''' </summary>
    Private ReadOnly _legacyWithSuffix As New List(Of LegacyMicEEntry)
    Private ReadOnly _legacyPrefixOnly As New List(Of LegacyMicEEntry)

    ''' <summary>
    ''' Loads the database from the given JSON file.
    ''' </summary>
    Friend Sub New(databasePath As String)
        ' Any failure while reading or parsing empties every table, so a partly loaded database is
        ' never used and every later lookup returns Nothing rather than raising.
        Try
            Dim database As JObject = JObject.Parse(IO.File.ReadAllText(databasePath, Encoding.UTF8))

            ' TryCast yields Nothing when a section is missing or is not a JSON object, and each
            ' loader then returns without adding anything, so one absent section does not stop the
            ' others from loading.
            LoadTocalls(TryCast(database("tocalls"), JObject))
            LoadMicE(TryCast(database("mice"), JObject))
            LoadLegacyMicE(TryCast(database("micelegacy"), JObject))

            ' The tocall count adds the exact entries to the wildcard entries summed across every
            ' prefix group.
            Log("AprsDeviceIdentifier: loaded " & (_exactTocalls.Count +
                _wildcardTocalls.Values.Sum(Function(entries As List(Of WildcardEntry)) entries.Count)).ToString &
                " tocalls, " & _micESuffixes.Count.ToString & " Mic-E codes and " &
                (_legacyWithSuffix.Count + _legacyPrefixOnly.Count).ToString & " legacy Mic-E codes from " & databasePath)
        Catch ex As Exception
            _exactTocalls.Clear()
            _wildcardTocalls.Clear()
            _micESuffixes.Clear()
            _legacyWithSuffix.Clear()
            _legacyPrefixOnly.Clear()
            Log("!!Error in AprsDeviceIdentifier: could not read " & databasePath & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the tocall section into exact entries and wildcard entries, skipping any entry whose
    ''' value is not a JSON object. For a repeated exact tocall the first one read is kept, while
    ''' wildcard patterns are all kept in reading order, which is the order IdentifyByTocall later
    ''' tries them in.
    ''' </summary>
    Private Sub LoadTocalls(section As JObject)
        If section Is Nothing Then Exit Sub

        For Each entry As JProperty In section.Properties
            Dim details As JObject = TryCast(entry.Value, JObject)
            If details Is Nothing Then Continue For

            Dim tocall As String = entry.Name
            Dim device As AprsDevice = CreateDevice(details, String.Empty)

            If IsExactTocall(tocall) Then
                If Not _exactTocalls.ContainsKey(tocall) Then _exactTocalls.Add(tocall, device)
            Else
                ' The group key is everything before the first wildcard character, cut to at most
                ' MaximumFixedPrefixLength characters, for example "ABC" for the pattern "ABCn*";
                ' IdentifyByTocall finds the group again by cutting the address down to the same
                ' length.
                Dim prefix As String = tocall.Substring(0, Math.Min(MaximumFixedPrefixLength, GetFixedPrefixLength(tocall)))

                Dim entries As List(Of WildcardEntry) = Nothing
                If Not _wildcardTocalls.TryGetValue(prefix, entries) Then
                    entries = New List(Of WildcardEntry)
                    _wildcardTocalls.Add(prefix, entries)
                End If

                entries.Add(New WildcardEntry With {.Pattern = tocall, .Device = device})
            End If
        Next
    End Sub

    Private Sub LoadMicE(section As JObject)
        If section Is Nothing Then Exit Sub

        For Each entry As JProperty In section.Properties
            Dim details As JObject = TryCast(entry.Value, JObject)
            If details Is Nothing Then Continue For

            ' Only two-character codes are used.
            If entry.Name.Length = 2 AndAlso Not _micESuffixes.ContainsKey(entry.Name) Then
                ' Keys of any other length are ignored, and when a code is already stored the
                ' first entry wins. The code itself is handed to the device so it is recorded with
                ' it.
                _micESuffixes.Add(entry.Name, CreateDevice(details, entry.Name))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the legacy Mic-E entries, each of which needs a one-character prefix; entries with a
    ''' missing, empty or longer prefix are skipped by the check below.
    ''' </summary>
    Private Sub LoadLegacyMicE(section As JObject)
        If section Is Nothing Then Exit Sub

        For Each entry As JProperty In section.Properties
            Dim details As JObject = TryCast(entry.Value, JObject)
            If details Is Nothing Then Continue For

            Dim prefix As String = ReadText(details, "prefix")
            Dim suffix As String = ReadText(details, "suffix")

            If prefix.Length <> 1 Then Continue For

            ' A one-character suffix puts the entry in the list that IdentifyMicE checks first; a
            ' missing, empty or longer suffix makes it a prefix-only entry.
            If suffix.Length = 1 Then
                _legacyWithSuffix.Add(New LegacyMicEEntry With {.Prefix = prefix(0), .Suffix = suffix(0), .Device = CreateDevice(details, suffix)})
            Else
                ' The null character only fills the field: entries in the prefix-only list never
                ' have their suffix compared.
                _legacyPrefixOnly.Add(New LegacyMicEEntry With {.Prefix = prefix(0), .Suffix = ChrW(0), .Device = CreateDevice(details, String.Empty)})
            End If
        Next
    End Sub

    ''' <summary>
    ''' The Mic-E code stored with the device is empty for tocalls and prefix-only legacy entries,
    ''' the one-character suffix for other legacy entries and the two-character code for current
    ''' Mic-E entries.
    ''' </summary>
    Private Shared Function CreateDevice(details As JObject, micESuffix As String) As AprsDevice
        Return New AprsDevice(ReadText(details, "vendor"), ReadText(details, "model"),
                              ReadText(details, "class"), ReadText(details, "os"), micESuffix)
    End Function

    Private Shared Function ReadText(details As JObject, name As String) As String
        Dim value As JToken = details(name)
        ' A missing property becomes the empty string, so the loaders can test Length without
        ' checking for Nothing.
        If value Is Nothing Then Return String.Empty

        Return value.ToString
    End Function

    ''' <summary>
    ''' Identifies the device (if any) that is responsible for using the given tocall, matching it using
    ''' the rules set out in the documentation at https://github.com/aprsorg/aprs-devices/blob/master/README.md.
    ''' SSIDs are ignored as they have no impact on matches.
    ''' </summary>
    Friend Function IdentifyByTocall(tocall As String) As AprsDevice
        If String.IsNullOrWhiteSpace(tocall) Then Return Nothing

        ' The address is folded to upper case, so fixed letters in a pattern only match when
        ' written in upper case, and a lower-case "n" in a pattern is always a wildcard.
        Dim address As String = tocall.Trim.ToUpperInvariant

        ' Remove any SSID: they have no impact on matches.
        Dim ssidStart As Integer = address.IndexOf("-"c)
        ' For "ABC7XY-9" the address becomes "ABC7XY"; an input that starts with "-" leaves an
        ' empty address, which the next line rejects.
        If ssidStart >= 0 Then address = address.Substring(0, ssidStart)

        If address.Length = 0 Then Return Nothing

        Dim device As AprsDevice = Nothing

        ' Exact matches are tocalls that contain no wildcard characters.
        If _exactTocalls.TryGetValue(address, device) Then Return device

        ' Otherwise look up by fixed prefix, removing the last character and looking again if need be.
        For length As Integer = Math.Min(MaximumFixedPrefixLength, address.Length) To 1 Step -1
            Dim entries As List(Of WildcardEntry) = Nothing

            ' The longest prefix is tried first, so a more specific group is searched before a
            ' shorter one. Example: "ABC7XY" tries "ABC7X", "ABC7", then "ABC"; if the "ABC" group
            ' holds "ABCn*", the pattern matches because "7" is a digit and "XY" falls in the
            ' tail.
            If _wildcardTocalls.TryGetValue(address.Substring(0, length), entries) Then
                For Each entry As WildcardEntry In entries
                    ' Within a group the first matching pattern in reading order is returned, even
                    ' if a later one would also match.
                    If MatchesWildcard(entry.Pattern, address) Then Return entry.Device
                Next
            End If
        Next

        ' Reached when no exact tocall matched and no group held a matching pattern.
        Return Nothing
    End Function

    ''' <summary>
    ''' Identifies the device (if any) that is responsible for using the given Mic-E type position report,
    ''' given its entire information field (including the data type identifier). The codes are explained in
    ''' the documentation at https://github.com/aprsorg/aprs-devices/blob/master/README.md.
    ''' </summary>
    Friend Function IdentifyMicE(informationField As String) As AprsDevice
        ' The field must be longer than the header so that the remainder holds at least one
        ' character to read.
        If informationField Is Nothing OrElse informationField.Length <= MicEHeaderLength Then Return Nothing

        ' The initial portion of the information field does not contain the message code.
        Dim remainder As String = informationField.Substring(MicEHeaderLength)
        Dim firstCharacter As Char = remainder(0)

        ' Legacy codes with both a prefix and a suffix are checked first, then those with a prefix alone.
        For Each legacy As LegacyMicEEntry In _legacyWithSuffix
            ' The last character of the field is compared with the suffix; requiring two
            ' characters keeps one character from serving as both prefix and suffix.
            If remainder.Length >= 2 AndAlso firstCharacter = legacy.Prefix AndAlso
                    remainder(remainder.Length - 1) = legacy.Suffix Then
                Return legacy.Device
            End If
        Next

        ' Any prefix-only legacy match ends the search, so it is preferred over a current
        ' two-character code at the end of the same field.
        For Each legacy As LegacyMicEEntry In _legacyPrefixOnly
            If firstCharacter = legacy.Prefix Then Return legacy.Device
        Next

        ' New-style messages instead make use of a two-character code at the end of the information
        ' field.
        If remainder.Length >= MicENewStyleSuffixLength Then
            Dim device As AprsDevice = Nothing

            ' The last two characters are the lookup key; the dictionary compares ordinally, so
            ' their case must match the stored code exactly.
            If _micESuffixes.TryGetValue(remainder.Substring(remainder.Length - MicENewStyleSuffixLength), device) Then Return device
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Device database patterns that contain no wildcard characters are exact tocalls: they match exactly
    ''' one destination address. Wildcard patterns contain "?", "n" or "*" and may match several.
    ''' </summary>
    Private Shared Function IsExactTocall(pattern As String) As Boolean
        ' A pattern is exact when the scan for wildcard characters runs to its end without finding
        ' one.
        Return GetFixedPrefixLength(pattern) = pattern.Length
    End Function

    ''' <summary>
    ''' The number of initial characters of the given pattern before its first wildcard character ("?", "n"
    ''' or "*"), or the length of the pattern if it has none.
    ''' </summary>
    Private Shared Function GetFixedPrefixLength(pattern As String) As Integer
        ' Example: "ABCn*" gives 3, "ABC" also gives 3 and so counts as exact, and an empty
        ' pattern gives 0.
        For i As Integer = 0 To pattern.Length - 1
            Select Case pattern.Chars(i)
                Case "?"c, "n"c, "*"c
                    Return i
            End Select
        Next

        Return pattern.Length
    End Function

    ''' <summary>
    ''' Matches a destination address against a wildcard pattern from the device database, where "?"
    ''' represents any character, "n" represents any digit and an asterisk (at the end of the pattern)
    ''' represents any number (including zero) of further characters.
    ''' </summary>
    Private Shared Function MatchesWildcard(pattern As String, destination As String) As Boolean
        ' Only an asterisk in the last position opens a tail; an asterisk anywhere else falls to
        ' the literal comparison below.
        Dim allowsTail As Boolean = (pattern.Length > 0 AndAlso pattern.Chars(pattern.Length - 1) = "*"c)
        Dim fixedLength As Integer = If(allowsTail, pattern.Length - 1, pattern.Length)

        If allowsTail Then
            ' With a tail the address must still hold every character before the asterisk; without
            ' one the lengths must be equal, so "XYn" matches "XY5" but not "XY5A".
            If destination.Length < fixedLength Then Return False
        Else
            If destination.Length <> fixedLength Then Return False
        End If

        For i As Integer = 0 To fixedLength - 1
            Select Case pattern.Chars(i)
                Case "n"c
                    ' "n" accepts only the ASCII digits 0 to 9.
                    If destination.Chars(i) < "0"c OrElse destination.Chars(i) > "9"c Then Return False
                Case "?"c
                    ' Any character.
                Case Else
                    ' Any other pattern character must equal the address character exactly, case
                    ' included.
                    If pattern.Chars(i) <> destination.Chars(i) Then Return False
            End Select
        Next

        Return True
    End Function

    ''' <summary>
    ''' Ties a raw pattern to its device inside a prefix group, so the pattern can be rechecked
    ''' against each address.
    ''' </summary>
    Private NotInheritable Class WildcardEntry
        Public Pattern As String
        Public Device As AprsDevice
    End Class

    ''' <summary>
    ''' Suffix only carries meaning for entries held in the with-suffix list.
    ''' </summary>
    Private NotInheritable Class LegacyMicEEntry
        Public Prefix As Char
        Public Suffix As Char
        Public Device As AprsDevice
    End Class

End Class
