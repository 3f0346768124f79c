Imports System.Text.RegularExpressions

''' <summary>The pure parse and command-building side of PinPoint's ANSRVR protocol support.</summary>
Friend NotInheritable Class AnsrvrProtocol
    ''' <summary>The ANSRVR server callsign.</summary>
    Friend Const ServerCallsign As String = "ANSRVR"
    Private Const GroupNamePattern As String = "[A-Za-z0-9-]+"
    ''' <summary>
    ''' Every pattern below is built with this timeout, so a runaway match raises
    ''' RegexMatchTimeoutException; each public entry point here catches it and returns an empty
    ''' or negative result instead of letting it escape.
    ''' </summary>
    Private Const RegexTimeoutMilliseconds As Integer = 250
    ''' <summary>
    ''' A trailing '+' on a list reply means the server cut the list short and more entries
    ''' follow in a later message; see FillListEntries and ParseListContinuation.
    ''' </summary>
    Private Const ContinuationMarker As Char = "+"c
    ''' <summary>Longest body the compose box will send in one packet.</summary>
    Friend Const MaximumMessageLength As Integer = 67

    ''' <summary>
    ''' Singleline lets '.' cross newlines, so the (.*) captures keep a multi-line remainder
    ''' whole, and CultureInvariant keeps IgnoreCase matching the same on every system locale.
    ''' </summary>
    Private Shared ReadOnly RegexOptionsCommon As RegexOptions = RegexOptions.Singleline Or RegexOptions.CultureInvariant
    ''' <summary>
    ''' Matches a tagged body: one upper-case letter, a colon, the group name, then an optional
    ''' space and the remainder. For example "N:hotg Now Monitoring with 5 Members" gives tag N,
    ''' group hotg and the remainder after the space. There is no IgnoreCase, so a lower-case
    ''' tag letter does not match.
    ''' </summary>
    Private Shared ReadOnly _tagged As New Regex("^([A-Z]):([A-Za-z0-9-]+)(?: (.*))?$", RegexOptionsCommon, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _joined As New Regex("^Now Monitoring with (\d+) Members?$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    ''' <summary>
    ''' "Removed From Group" with any trailing text and "Already Removed" are both reported as
    ''' Left, so leaving a group you are not in still counts as a successful leave.
    ''' </summary>
    Private Shared ReadOnly _left As New Regex("^(?:Removed From Group\b.*|Already Removed)$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _receipt As New Regex("^(\d+) Messages? Sent$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _noSuchGroup As New Regex("^No Such Group$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _createdWithDescription As New Regex("^New Group Description\((.*)\)$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    ''' <summary>
    ''' Reply to creating a group that has no description yet; it is reported as GroupCreated,
    ''' the same kind as the form that carries a description.
    ''' </summary>
    Private Shared ReadOnly _createdPrompt As New Regex("^Send D [A-Za-z0-9-]+ <Description>$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _memberOf As New Regex("^Member Of (.*)$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _noMemberships As New Regex("^No Memberships$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    ''' <summary>
    ''' Anchored only at the start, so any text after the fixed phrase still matches.
    ''' </summary>
    Private Shared ReadOnly _duplicate As New Regex("^Duplicate \(retry\?\) request suppressed\b", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    ''' <summary>
    ''' One list token: an optional "O:" prefix that marks ownership, then the name and a count
    ''' in parentheses. "O:HOTG(5)" gives owner, HOTG, 5.
    ''' </summary>
    Private Shared ReadOnly _listEntry As New Regex("^(O:)?([A-Za-z0-9-]+)\((\d+)\)$", RegexOptionsCommon, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _doesNotExist As New Regex("^([A-Za-z0-9-]+) Does Not Exist$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _description As New Regex("^Group\(([A-Za-z0-9-]+)\) Description\((.*)\)$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _owner As New Regex("^Own:(\S+)$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _memberCount As New Regex("^(\d+) Members? In ([A-Za-z0-9-]+)$", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    Private Shared ReadOnly _groupName As New Regex("^[A-Za-z0-9-]+$", RegexOptionsCommon, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))
    ''' <summary>
    ''' Picks the group out of an outgoing command body. The name must be followed by a space or
    ''' the end of the body, so "CQ hotg hi" and "J HOTG" match, while the list command "L"
    ''' never does.
    ''' </summary>
    Private Shared ReadOnly _commandGroup As New Regex("^(?:CQ|J|U|D|\?) ([A-Za-z0-9-]+)(?: |$)", RegexOptionsCommon Or RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(RegexTimeoutMilliseconds))

    ''' <summary>
    ''' All members are Shared, and the private constructor stops instances from being created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Builds the ANSRVR list command.</summary>
    Friend Shared Function BuildListCommand() As String
        Return "L"
    End Function

    ''' <summary>Builds the ANSRVR join command.</summary>
    Friend Shared Function BuildJoinCommand(groupName As String) As String
        Return "J " & NormalizeGroupName(groupName)
    End Function

    ''' <summary>Builds the ANSRVR leave command.</summary>
    Friend Shared Function BuildLeaveCommand(groupName As String) As String
        Return "U " & NormalizeGroupName(groupName)
    End Function

    ''' <summary>Builds the ANSRVR info command.</summary>
    Friend Shared Function BuildInfoCommand(groupName As String) As String
        Return "? " & NormalizeGroupName(groupName)
    End Function

    ''' <summary>Builds the ANSRVR describe command.</summary>
    Friend Shared Function BuildDescribeCommand(groupName As String, description As String) As String
        ' description must not be Nothing, because Trim is called on it directly.
        Return "D " & NormalizeGroupName(groupName) & " " & description.Trim()
    End Function

    ''' <summary>Builds a group chat command.</summary>
    Friend Shared Function BuildSendCommand(groupName As String, text As String) As String
        ' text is appended exactly as given, without trimming, so any leading spaces go to the
        ' server as part of the message.
        Return "CQ " & NormalizeGroupName(groupName) & " " & text
    End Function

    ''' <summary>Normalizes a group name for the active AprsMessage.GroupName key.</summary>
    Friend Shared Function NormalizeGroupName(groupName As String) As String
        ' Nothing becomes an empty string and " hotg " becomes "HOTG". The name is not
        ' validated here; IsValidGroupName does that separately.
        Return If(groupName, String.Empty).Trim().ToUpperInvariant()
    End Function

    ''' <summary>Returns True when groupName is a valid ANSRVR group name.</summary>
    Friend Shared Function IsValidGroupName(groupName As String) As Boolean
        If String.IsNullOrWhiteSpace(groupName) Then Return False
        Try
            ' The name is trimmed before matching, so " hotg " is valid; lower-case letters
            ' also pass because the pattern accepts both cases.
            Return _groupName.IsMatch(groupName.Trim())
        Catch ex As RegexMatchTimeoutException
            Return False
        End Try
    End Function

    ''' <summary>Returns True when the message is ANSRVR protocol traffic.</summary>
    Friend Shared Function IsAnsrvrMessage(message As AprsMessage) As Boolean
        If message Is Nothing Then Return False
        ' VB string comparison treats a Nothing GroupName as equal to String.Empty, so a
        ' message with no group name falls through to the callsign checks.
        Return message.GroupName <> String.Empty OrElse IsServerCallsign(message.FromCall) OrElse IsServerCallsign(message.ToCall)
    End Function

    ''' <summary>Returns the canonical ANSRVR group for an AprsMessage, or empty string when no group is known.</summary>
    Friend Shared Function GetMessageGroupName(message As AprsMessage) As String
        If message Is Nothing Then Return ""
        ' An explicit GroupName takes precedence. Otherwise a group can be recovered only from
        ' a message addressed to the server, because only those bodies are commands.
        If message.GroupName <> String.Empty Then Return NormalizeGroupName(message.GroupName)
        If Not IsServerCallsign(message.ToCall) Then Return ""

        Try
            ' For example, a body of "CQ hotg hello" sent to ANSRVR yields "HOTG". A reply
            ' from the server that has no GroupName yields "".
            Dim match = _commandGroup.Match(If(message.Body, String.Empty).Trim())
            Return If(match.Success, NormalizeGroupName(match.Groups(1).Value), "")
        Catch ex As RegexMatchTimeoutException
            Return ""
        End Try
    End Function

    ''' <summary>Returns True for ANSRVR or a defensively trimmed SSID-form server callsign.</summary>
    Friend Shared Function IsServerCallsign(callsign As String) As Boolean
        If String.IsNullOrWhiteSpace(callsign) Then Return False
        Dim value = callsign.Trim().ToUpperInvariant()
        Dim dashIndex = value.IndexOf("-"c)
        ' Drops an SSID suffix, so "ansrvr-1" becomes "ANSRVR", while "ANSRVRX" still fails
        ' the comparison below.
        If dashIndex >= 0 Then value = value.Substring(0, dashIndex)
        Return value = ServerCallsign
    End Function

    ''' <summary>Parses an ANSRVR message body. isFromServer disambiguates retransmitted chat with ANSRVR server replies.</summary>
    Friend Shared Function Parse(body As String, isFromServer As Boolean) As AnsrvrParseResult
        Dim result As New AnsrvrParseResult()
        ' A Nothing or empty body returns a fresh result with none of its fields set.
        If String.IsNullOrEmpty(body) Then Return result

        Try
            Dim trimmed = body.Trim()
            Dim tagMatch = _tagged.Match(trimmed)
            If tagMatch.Success Then
                result.Tag = tagMatch.Groups(1).Value
                result.GroupName = NormalizeGroupName(tagMatch.Groups(2).Value)
                Dim rest = If(tagMatch.Groups(3).Success, tagMatch.Groups(3).Value, "")
                ' A tagged body from anyone other than the server is treated as group chat,
                ' and the remainder becomes the chat text without being classified further.
                If Not isFromServer Then
                    result.Kind = AnsrvrMessageKind.GroupChat
                    result.Text = rest
                    Return result
                End If
                ParseGroupNotice(rest, result)
                Return result
            End If

            ' An untagged body that is not from the server is left unclassified and returned
            ' as a fresh result.
            If isFromServer Then ParseServerReply(trimmed, result)
        Catch ex As RegexMatchTimeoutException
            Log("!!AnsrvrProtocol.Parse timed out: " & ex.Message)
            ' Any partial result is thrown away and a fresh one is returned, so callers never
            ' see half-filled fields. Timeouts are logged apart from other failures.
            Return New AnsrvrParseResult()
        Catch ex As Exception
            Log("!!AnsrvrProtocol.Parse failed: " & ex.Message)
            Return New AnsrvrParseResult()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Tests the remainder of a tagged server notice against each pattern in turn, and the
    ''' first match wins. If none matches, the raw remainder is kept as a GroupNotice; a tag
    ''' with no text therefore becomes a GroupNotice with empty Text.
    ''' </summary>
    Private Shared Sub ParseGroupNotice(rest As String, result As AnsrvrParseResult)
        Dim match = _joined.Match(rest)
        If match.Success Then
            result.Kind = AnsrvrMessageKind.Joined
            result.Number = ParseCount(match.Groups(1).Value)
            Return
        End If

        If _left.IsMatch(rest) Then
            result.Kind = AnsrvrMessageKind.Left
            Return
        End If

        match = _receipt.Match(rest)
        If match.Success Then
            result.Kind = AnsrvrMessageKind.DeliveryReceipt
            result.Number = ParseCount(match.Groups(1).Value)
            Return
        End If

        If _noSuchGroup.IsMatch(rest) Then
            result.Kind = AnsrvrMessageKind.NoSuchGroup
            Return
        End If

        match = _createdWithDescription.Match(rest)
        If match.Success Then
            result.Kind = AnsrvrMessageKind.GroupCreated
            result.Text = match.Groups(1).Value
            Return
        End If

        If _createdPrompt.IsMatch(rest) Then
            result.Kind = AnsrvrMessageKind.GroupCreated
            Return
        End If

        result.Kind = AnsrvrMessageKind.GroupNotice
        result.Text = rest
    End Sub

    Private Shared Sub FillListEntries(entriesText As String, result As AnsrvrParseResult)
        ' The continuation flag is read from the whole text before it is split. For example
        ' "O:HOTG(5) NETS(12)+" gives HOTG (owner, 5), NETS (12) and IsContinued True.
        result.IsContinued = HasContinuationMarker(entriesText)
        Dim parts = entriesText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        For Each part In parts
            ' TrimEnd removes every trailing '+', so "NETS(12)+" parses, and a lone "+" token
            ' becomes empty and is skipped.
            Dim entry = part.TrimEnd(ContinuationMarker)
            If entry = String.Empty Then Continue For
            Dim match = _listEntry.Match(entry)
            If match.Success Then
                result.Entries.Add(New AnsrvrListEntry() With {
                    .Name = NormalizeGroupName(match.Groups(2).Value),
                    .IsOwner = match.Groups(1).Success,
                    .MemberCount = ParseCount(match.Groups(3).Value)
                })
            Else
                ' An unreadable token only sets this flag; the readable entries around it are
                ' still added.
                result.HasUnreadableEntries = True
            End If
        Next
    End Sub

    ''' <summary>Parses one continuation server list message. Returns Nothing unless it has usable entries and no unreadable data.</summary>
    Friend Shared Function ParseListContinuation(body As String) As AnsrvrParseResult
        Try
            If String.IsNullOrWhiteSpace(body) Then Return Nothing

            Dim result As New AnsrvrParseResult() With {.Kind = AnsrvrMessageKind.MyGroupsList}
            FillListEntries(body.Trim(), result)
            ' Continuation bodies carry no "Member Of" prefix, so any unreadable token rejects
            ' the whole message. This keeps ordinary text from being taken for list entries.
            Return If(result.Entries.Count > 0 AndAlso Not result.HasUnreadableEntries, result, Nothing)
        Catch ex As RegexMatchTimeoutException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Untagged server replies are checked in a fixed order, and the first match decides the
    ''' kind. A "Member Of" reply keeps its entries even when HasUnreadableEntries is set.
    ''' </summary>
    Private Shared Sub ParseServerReply(text As String, result As AnsrvrParseResult)
        Dim match = _memberOf.Match(text)
        If match.Success Then
            result.Kind = AnsrvrMessageKind.MyGroupsList
            FillListEntries(match.Groups(1).Value, result)
            Return
        End If

        If _noMemberships.IsMatch(text) Then
            result.Kind = AnsrvrMessageKind.MyGroupsList
            ' An empty membership is reported as MyGroupsList with this flag set and no
            ' entries.
            result.HasNoMemberships = True
            Return
        End If

        If _duplicate.IsMatch(text) Then
            result.Kind = AnsrvrMessageKind.DuplicateSuppressed
            result.Text = text
            Return
        End If

        match = _doesNotExist.Match(text)
        If match.Success Then
            result.Kind = AnsrvrMessageKind.GroupDoesNotExist
            result.GroupName = NormalizeGroupName(match.Groups(1).Value)
            Return
        End If

        match = _description.Match(text)
        If match.Success Then
            result.Kind = AnsrvrMessageKind.GroupDescription
            result.GroupName = NormalizeGroupName(match.Groups(1).Value)
            result.Text = match.Groups(2).Value
            Return
        End If

        match = _owner.Match(text)
        If match.Success Then
            result.Kind = AnsrvrMessageKind.GroupOwner
            ' The owner callsign is upper-cased, and \S+ means it cannot contain spaces.
            result.Text = match.Groups(1).Value.ToUpperInvariant()
            Return
        End If

        match = _memberCount.Match(text)
        If match.Success Then
            result.Kind = AnsrvrMessageKind.GroupMemberCount
            ' "3 Members In hotg" gives Number 3 and GroupName HOTG.
            result.Number = ParseCount(match.Groups(1).Value)
            result.GroupName = NormalizeGroupName(match.Groups(2).Value)
            Return
        End If

        result.Kind = AnsrvrMessageKind.Unrecognised
        ' An unrecognised reply keeps its trimmed text for display.
        result.Text = text
    End Sub

    Private Shared Function ParseCount(digits As String) As Integer
        Dim value As Integer
        ' Digits that do not fit in an Integer, such as "99999999999", fail TryParse and give
        ' 0, as does an empty string.
        Return If(Integer.TryParse(digits, value), value, 0)
    End Function

    ''' <summary>Returns True when text ends with the ANSRVR truncation continuation marker after trailing whitespace.</summary>
    Friend Shared Function HasContinuationMarker(text As String) As Boolean
        ' Trailing whitespace is ignored, so "HOTG(5) +  " counts as continued.
        Return Not String.IsNullOrEmpty(text) AndAlso text.TrimEnd().EndsWith(ContinuationMarker)
    End Function

    ''' <summary>Removes a trailing ANSRVR continuation marker after trailing whitespace.</summary>
    Friend Shared Function StripContinuationMarker(text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""

        Dim trimmed = text.TrimEnd()
        ' Only one marker is removed, so "x++" becomes "x+". Trailing whitespace is removed
        ' even when there is no marker.
        If trimmed.EndsWith(ContinuationMarker) Then trimmed = trimmed.Substring(0, trimmed.Length - 1)
        Return trimmed
    End Function
End Class
