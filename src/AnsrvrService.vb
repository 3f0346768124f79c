Imports Newtonsoft.Json

''' <summary>
''' Holds the operator's group records for the whole program in shared state, with a private
''' constructor so no instance exists. Records are keyed by normalised name and loaded lazily. Every
''' change is written to disk and announced through GroupChanged.
''' </summary>
Public NotInheritable Class AnsrvrService

    ''' <summary>
    ''' Stored under the folder that DataLocationService resolves, and used for both loading and
    ''' saving.
    ''' </summary>
    Private Const FileName As String = "PinPointAnsrvrGroups.json"

    'an INFO reply (the self-description, then the hidden OWNER line) arrives
    'as a couple of radio pieces. How long we'll route stray server text to
    'the group awaiting INFO, and treat it as that group's own description
    'rather than something to just discard.
    Private Const InfoReplyWindowMinutes As Integer = 3
    ''' <summary>
    ''' Set before loading is attempted, so a failed or empty load is never retried and the service
    ''' carries on with whatever groups it has.
    ''' </summary>
    Private Shared _IsLoaded As Boolean
    ''' <summary>
    ''' True while a group description ended with the continuation marker, so the next stray server
    ''' text is appended to it without a name prefix; a new INFO request and an owner or
    ''' member-count reply clear it.
    ''' </summary>
    Private Shared _IsInfoDescriptionContinued As Boolean
    'How long the continuation pieces of a group list keep arriving for.
    Private Const ListContinuationWindowMinutes As Integer = 3
    ''' <summary>
    ''' Set when a list piece says more follows; the next piece within the window then adds to
    ''' _ListedNames instead of starting a new list.
    ''' </summary>
    Private Shared _IsListContinued As Boolean
    ''' <summary>
    ''' Keys are always the normalised group name, and lookups ignore case, so "Net" and "NET" share
    ''' one record.
    ''' </summary>
    Private Shared ReadOnly _Groups As New Dictionary(Of String, AnsrvrGroup)(StringComparer.OrdinalIgnoreCase)
    Private Shared _InfoGroupName As String = ""
    ''' <summary>
    ''' Paired with _InfoGroupName; GetPendingInfoGroup ignores the name once this time is more than
    ''' InfoReplyWindowMinutes old.
    ''' </summary>
    Private Shared _InfoRequestedAt As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Empty means no probe is running; the first resolution clears it, so ProbeResolved fires at
    ''' most once per BeginProbe.
    ''' </summary>
    Private Shared _ProbeGroupName As String = ""
    ''' <summary>
    ''' Gathers names across every piece of one group list so that, at the end, memberships missing
    ''' from the whole list can be dropped.
    ''' </summary>
    Private Shared ReadOnly _ListedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Turned off when any piece had unreadable entries; the end-of-list pass then drops no
    ''' memberships, because a missing name may just be unreadable.
    ''' </summary>
    Private Shared _IsListReadable As Boolean = True
    Private Shared _ListLastPieceAt As DateTime = DateTime.MinValue

    Private Sub New()
    End Sub

    Public Shared Event GroupChanged As EventHandler(Of String)
    Public Shared Event GroupListReceived As EventHandler
    Public Shared Event DuplicateSuppressed As EventHandler
    Public Shared Event GroupDetailsReceived As EventHandler(Of GroupDetailsReceivedEventArgs)
    ''' <summary>
    ''' Normalises the name before raising the event. A failing handler is logged and swallowed so
    ''' parsing carries on. The flag is true for a description reply and false for a member-count
    ''' reply.
    ''' </summary>
    Private Shared Sub RaiseGroupDetailsReceived(groupName As String, isDescriptionConfirmation As Boolean)
        Try
            RaiseEvent GroupDetailsReceived(Nothing, New GroupDetailsReceivedEventArgs(AnsrvrProtocol.NormalizeGroupName(groupName), isDescriptionConfirmation))
        Catch ex As Exception
            Log("!!AnsrvrService.GroupDetailsReceived handler failed: " & ex.Message)
        End Try
    End Sub
    Public Shared Event ProbeResolved As EventHandler(Of ProbeResolvedEventArgs)

    Public NotInheritable Class GroupDetailsReceivedEventArgs
        Inherits EventArgs
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property IsDescriptionConfirmation As Boolean
        Friend Sub New(groupName As String, isDescriptionConfirmation As Boolean)
            _GroupName = groupName
            _IsDescriptionConfirmation = isDescriptionConfirmation
        End Sub
    End Class

    Public NotInheritable Class ProbeResolvedEventArgs
        Inherits EventArgs
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property Exists As Boolean
        Friend Sub New(groupName As String, exists As Boolean)
            _GroupName = groupName
            _Exists = exists
        End Sub
    End Class

    ''' <summary>
    ''' Read from settings on each call; while it is false, IsGroupChat and HandleInbound return at
    ''' once without touching any state.
    ''' </summary>
    Public Shared ReadOnly Property IsEnabled As Boolean
        Get
            Return My.Settings.ansrvrEnabled
        End Get
    End Property

    ''' <summary>
    ''' Returns a new list sorted by name, but the group objects in it are the live records, so
    ''' changes to them bypass saving.
    ''' </summary>
    Public Shared Function GetGroups() As List(Of AnsrvrGroup)
        EnsureLoaded()
        Return _Groups.Values.OrderBy(Function(g) g.Name, StringComparer.OrdinalIgnoreCase).ToList
    End Function

    ''' <summary>
    ''' Normalises first so the lookup matches the stored keys, and returns Nothing for a group that
    ''' is not known.
    ''' </summary>
    Public Shared Function GetGroup(groupName As String) As AnsrvrGroup
        EnsureLoaded()
        Dim g As AnsrvrGroup = Nothing
        _Groups.TryGetValue(AnsrvrProtocol.NormalizeGroupName(groupName), g)
        Return g
    End Function

    Public Shared Function IsMemberOf(groupName As String) As Boolean
        Dim g As AnsrvrGroup = GetGroup(groupName)
        Return g IsNot Nothing AndAlso g.IsMember
    End Function

    Public Shared Function IsMuted(groupName As String) As Boolean
        Dim g As AnsrvrGroup = GetGroup(groupName)
        Return g IsNot Nothing AndAlso g.IsMuted
    End Function

    ''' <summary>
    ''' Does nothing for an unknown group or an unchanged value, which avoids a needless save and
    ''' event.
    ''' </summary>
    Public Shared Sub SetMuted(groupName As String, isMuted As Boolean)
        Try
            Dim g As AnsrvrGroup = GetGroup(groupName)
            If g Is Nothing OrElse g.IsMuted = isMuted Then Return
            g.IsMuted = isMuted
            CommitChange(g.Name)
        Catch ex As Exception
            Log("!!AnsrvrService.SetMuted failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the reply window for INFO on this group and drops any half-built description, so
    ''' leftover text cannot run into the new group.
    ''' </summary>
    Public Shared Sub NoteInfoRequested(groupName As String)
        _InfoGroupName = AnsrvrProtocol.NormalizeGroupName(groupName)
        _InfoRequestedAt = DateTime.Now
        _IsInfoDescriptionContinued = False
    End Sub

    ''' <summary>
    ''' Also counts as an INFO request, so the reply's description and owner lines land on the
    ''' probed group. The probe resolves on a member-count, owner or does-not-exist reply, or on
    ''' stray text starting with the name and a space.
    ''' </summary>
    Public Shared Sub BeginProbe(groupName As String)
        _ProbeGroupName = AnsrvrProtocol.NormalizeGroupName(groupName)
        NoteInfoRequested(_ProbeGroupName)
    End Sub

    ''' <summary>
    ''' Clears the probe without raising ProbeResolved; the INFO window it opened stays open.
    ''' </summary>
    Public Shared Sub CancelProbe()
        _ProbeGroupName = ""
    End Sub

    ''' <summary>
    ''' Text from the server itself is never group chat, and chat counts only for a group the
    ''' operator is a member of.
    ''' </summary>
    Public Shared Function IsGroupChat(fromCall As String, body As String) As Boolean
        Try
            If Not IsEnabled Then Return False
            If AnsrvrProtocol.IsServerCallsign(fromCall) Then Return False
            Dim parsed = AnsrvrProtocol.Parse(body, False)
            Return parsed.Kind = AnsrvrMessageKind.GroupChat AndAlso IsMemberOf(parsed.GroupName)
        Catch ex As Exception
            Log("!!AnsrvrService.IsGroupChat failed: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the name of the group a message concerns, or "" when none applies, so callers can
    ''' route it. Chat for a group the operator has not joined is ignored, and any exception is
    ''' logged and gives "".
    ''' </summary>
    Public Shared Function HandleInbound(fromCall As String, body As String) As String
        Try
            If Not IsEnabled Then Return ""
            EnsureLoaded()
            Dim fromServer As Boolean = AnsrvrProtocol.IsServerCallsign(fromCall)
            Dim parsed = AnsrvrProtocol.Parse(body, fromServer)
            If parsed.Kind = AnsrvrMessageKind.Unrecognised Then
                ' The server sends list continuations and INFO descriptions as text the parser
                ' does not recognise, so such text gets a second look.
                If fromServer Then HandleUnrecognisedServerText(parsed.Text)
                Return ""
            End If
            If parsed.Kind = AnsrvrMessageKind.GroupChat Then
                Dim group = GetGroup(parsed.GroupName)
                If group Is Nothing OrElse Not group.IsMember Then Return ""
                ' Every received chat line saves the whole file once, through CommitChange.
                group.LastHeard = DateTime.Now
                CommitChange(group.Name)
                Return group.Name
            End If
            Return ApplyServerResult(parsed)
        Catch ex As Exception
            Log("!!AnsrvrService.HandleInbound failed: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Applies one recognised server reply to the stored records and gives the group name for the
    ''' caller, or "" for replies that concern no single group.
    ''' </summary>
    Private Shared Function ApplyServerResult(parsed As AnsrvrParseResult) As String
        Select Case parsed.Kind
            Case AnsrvrMessageKind.Joined
                Dim group = GetOrAddGroup(parsed.GroupName)
                group.IsMember = True
                group.MemberCount = parsed.Number
                CommitChange(group.Name)
                Return group.Name
            Case AnsrvrMessageKind.GroupCreated
                Dim group = GetOrAddGroup(parsed.GroupName)
                group.IsMember = True
                group.IsOwner = True
                group.MemberCount = 1
                ' The creator is recorded as owner from the operator's own callsign, and an empty
                ' description in the reply leaves any stored one alone.
                group.OwnerCallsign = MyCallsignForOwnerField()
                If parsed.Text <> "" Then group.Description = parsed.Text
                CommitChange(group.Name)
                Return group.Name
            ' The record is kept with its membership cleared rather than removed, and the name is
            ' returned even when no record exists.
            Case AnsrvrMessageKind.Left, AnsrvrMessageKind.NoSuchGroup
                Dim group = GetGroup(parsed.GroupName)
                If group IsNot Nothing Then
                    group.IsMember = False
                    group.IsOwner = False
                    group.MemberCount = 0
                    CommitChange(group.Name)
                End If
                Return parsed.GroupName
            Case AnsrvrMessageKind.DeliveryReceipt
                ' A receipt creates a record if none exists, so the count is kept even for a group
                ' not yet known.
                Dim group = GetOrAddGroup(parsed.GroupName)
                group.LastDeliveredCount = parsed.Number
                group.LastDeliveredAt = DateTime.Now
                CommitChange(group.Name)
                Return group.Name
            Case AnsrvrMessageKind.GroupNotice
                Return parsed.GroupName
            Case AnsrvrMessageKind.DuplicateSuppressed
                Try
                    RaiseEvent DuplicateSuppressed(Nothing, EventArgs.Empty)
                Catch ex As Exception
                    Log("!!AnsrvrService.DuplicateSuppressed handler failed: " & ex.Message)
                End Try
                Return ""
            Case AnsrvrMessageKind.MyGroupsList
                ApplyMyGroupsList(parsed)
                Return ""
            ' Unlike a leave, this removes the record entirely and resolves a matching probe as
            ' not existing.
            Case AnsrvrMessageKind.GroupDoesNotExist
                ForgetGroup(parsed.GroupName)
                ResolveProbe(parsed.GroupName, False)
                Return ""
            Case AnsrvrMessageKind.GroupDescription
                Dim group = GetGroup(parsed.GroupName)
                If group IsNot Nothing Then
                    group.Description = parsed.Text
                    CommitChange(group.Name)
                End If
                RaiseGroupDetailsReceived(parsed.GroupName, True)
                Return ""
            Case AnsrvrMessageKind.GroupOwner
                ' The owner line is tied to the group of the last INFO request, not to a name in
                ' the reply, and it ends any description continuation. The probe resolves even
                ' after the window has closed, but the owner is stored only within it.
                _IsInfoDescriptionContinued = False
                ResolveProbe(_InfoGroupName, True)
                Dim group = GetPendingInfoGroup()
                If group IsNot Nothing Then
                    group.OwnerCallsign = parsed.Text
                    CommitChange(group.Name)
                End If
                Return ""
            Case AnsrvrMessageKind.GroupMemberCount
                _IsInfoDescriptionContinued = False
                ' A member count proves the group exists, so it resolves a probe for that name and
                ' then ends the INFO exchange for the screens.
                ResolveProbe(parsed.GroupName, True)
                Dim group = GetGroup(parsed.GroupName)
                If group IsNot Nothing Then
                    group.MemberCount = parsed.Number
                    CommitChange(group.Name)
                End If
                RaiseGroupDetailsReceived(parsed.GroupName, False)
                Return ""
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Merges one piece of a group list. For example, a continued piece with A and B, then within
    ''' three minutes a final piece with C, gives {A, B, C}, and a joined group D is then dropped.
    ''' If C came four minutes later, the set would restart, and A and B would be dropped as well.
    ''' </summary>
    Private Shared Sub ApplyMyGroupsList(parsed As AnsrvrParseResult)
        If Not parsed.HasNoMemberships AndAlso _IsListContinued Then
            Dim gap = DateTime.Now.Subtract(_ListLastPieceAt)
            If gap.TotalMinutes <= ListContinuationWindowMinutes Then
                'this piece continues the list still building
            Else
                _ListedNames.Clear()
                _IsListReadable = True
            End If
        Else
            ' A "no memberships" reply or a new, uncontinued list always starts a fresh set.
            _ListedNames.Clear()
            _IsListReadable = True
        End If
        If parsed.HasUnreadableEntries Then _IsListReadable = False
        For Each entry In parsed.Entries
            _ListedNames.Add(entry.Name)
            ' Each listed entry is taken as a joined group, with its owner flag and count, and is
            ' saved on its own.
            Dim group = GetOrAddGroup(entry.Name)
            group.IsMember = True
            group.IsOwner = entry.IsOwner
            group.MemberCount = entry.MemberCount
            CommitChange(group.Name)
        Next
        If parsed.IsContinued Then
            _IsListContinued = True
            _ListLastPieceAt = DateTime.Now
        Else
            _IsListContinued = False
            If _IsListReadable Then
                ' A readable final piece that lists nothing and does not say "no memberships"
                ' drops nothing, so an empty parse cannot wipe every membership.
                If _ListedNames.Count > 0 OrElse parsed.HasNoMemberships Then
                    For Each group In _Groups.Values.Where(Function(g) g.IsMember AndAlso Not _ListedNames.Contains(g.Name)).ToList
                        group.IsMember = False
                        group.IsOwner = False
                        group.MemberCount = 0
                        CommitChange(group.Name)
                    Next
                End If
            End If
            ' Emptied after the final piece so the next list starts clean, and only then are
            ' screens told that the list is complete.
            _ListedNames.Clear()
            Try
                RaiseEvent GroupListReceived(Nothing, EventArgs.Empty)
            Catch ex As Exception
                Log("!!AnsrvrService.GroupListReceived handler failed: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Tries three readings in order: a list continuation, which stops here if it parses, then a
    ''' probe match, then an INFO description for the pending group.
    ''' </summary>
    Private Shared Sub HandleUnrecognisedServerText(text As String)
        If _IsListContinued Then
            Dim gap = DateTime.Now.Subtract(_ListLastPieceAt)
            If gap.TotalMinutes <= ListContinuationWindowMinutes Then
                Dim continued = AnsrvrProtocol.ParseListContinuation(text)
                If continued IsNot Nothing Then
                    ApplyMyGroupsList(continued)
                    Return
                End If
            End If
        End If
        If _ProbeGroupName <> "" AndAlso text IsNot Nothing AndAlso
           text.Trim.StartsWith(_ProbeGroupName & " ", StringComparison.OrdinalIgnoreCase) Then
            ResolveProbe(_ProbeGroupName, True)
        End If
        Dim groupToResolve = GetPendingInfoGroup()
        If groupToResolve IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(text) Then
            Dim trimmed As String = text.Trim()
            ' A continued piece is appended as it stands, with no separator added and no group
            ' name to strip.
            If _IsInfoDescriptionContinued Then
                'a ...-terminated description continues verbatim - no name prefix
                groupToResolve.Description = (groupToResolve.Description & trimmed).Trim()
            Else
                Dim nameTokenWithSpace As String = groupToResolve.Name & " "
                ' The first description piece must start with the group name and a space; any
                ' other text is ignored here.
                If Not trimmed.StartsWith(nameTokenWithSpace, StringComparison.OrdinalIgnoreCase) Then Return
                groupToResolve.Description = trimmed.Substring(nameTokenWithSpace.Length).Trim()
            End If
            ' The marker is checked on the combined text and then stripped, so a description can
            ' run on over several pieces.
            _IsInfoDescriptionContinued = AnsrvrProtocol.HasContinuationMarker(groupToResolve.Description)
            groupToResolve.Description = AnsrvrProtocol.StripContinuationMarker(groupToResolve.Description)
            CommitChange(groupToResolve.Name)
        End If
    End Sub

    ''' <summary>
    ''' Only the running probe's name raises the event; other names are ignored.
    ''' </summary>
    Private Shared Sub ResolveProbe(groupName As String, exists As Boolean)
        Dim normalised As String = AnsrvrProtocol.NormalizeGroupName(groupName)
        If _ProbeGroupName <> "" AndAlso normalised = _ProbeGroupName Then
            _ProbeGroupName = ""
            Try
                RaiseEvent ProbeResolved(Nothing, New ProbeResolvedEventArgs(normalised, exists))
            Catch ex As Exception
                Log("!!AnsrvrService.ProbeResolved handler failed: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Nothing when no INFO request is pending, when the request is more than
    ''' InfoReplyWindowMinutes old, or when the group has no record, so replies about unknown groups
    ''' are dropped.
    ''' </summary>
    Private Shared Function GetPendingInfoGroup() As AnsrvrGroup
        If _InfoGroupName = "" Then Return Nothing
        If DateTime.Now.Subtract(_InfoRequestedAt).TotalMinutes > InfoReplyWindowMinutes Then Return Nothing
        Return GetGroup(_InfoGroupName)
    End Function

    Private Shared Function MyCallsignForOwnerField() As String
        ' Turns the slashed Ø into the digit 0 and upper-cases the callsign, so it is stored in
        ' one fixed form.
        Return My.Settings.aprsMyCallsign.Replace("Ø", "0").ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Always returns a record, creating one under the normalised name on first use; callers then
    ''' change it and call CommitChange.
    ''' </summary>
    Private Shared Function GetOrAddGroup(groupName As String) As AnsrvrGroup
        Dim normalised As String = AnsrvrProtocol.NormalizeGroupName(groupName)
        Dim group As AnsrvrGroup = Nothing
        If Not _Groups.TryGetValue(normalised, group) Then
            group = New AnsrvrGroup With {.Name = normalised}
            _Groups(normalised) = group
        End If
        Return group
    End Function

    Private Shared Sub ForgetGroup(groupName As String)
        Dim normalised As String = AnsrvrProtocol.NormalizeGroupName(groupName)
        ' A name that was not stored causes no save and no event.
        If _Groups.Remove(normalised) Then CommitChange(normalised)
    End Sub

    Private Shared Sub CommitChange(groupName As String)
        ' Saving comes before the event, so handlers run after the new state is on disk; each
        ' change rewrites the whole file.
        Save()
        Try
            RaiseEvent GroupChanged(Nothing, groupName)
        Catch ex As Exception
            Log("!!AnsrvrService.GroupChanged handler failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Null entries and invalid names in the file are skipped, and names are normalised so a later
    ''' entry with the same name replaces an earlier one. A failure is logged, and whatever loaded
    ''' before it stays.
    ''' </summary>
    Private Shared Sub EnsureLoaded()
        If _IsLoaded Then Return
        _IsLoaded = True
        Dim status As SafeFileLoadStatus = Nothing
        Try
            Dim groups = SafeFile.LoadJson(Of List(Of AnsrvrGroup))(DataLocationService.GetFilePath(FileName), status)
            If groups Is Nothing Then Return
            For Each group In groups
                If group IsNot Nothing AndAlso AnsrvrProtocol.IsValidGroupName(group.Name) Then
                    group.Name = AnsrvrProtocol.NormalizeGroupName(group.Name)
                    _Groups(group.Name) = group
                End If
            Next
        Catch ex As Exception
            Log("!!AnsrvrService.EnsureLoaded failed (starting with no groups): " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes every stored group as indented JSON; a failure is logged and leaves the in-memory
    ''' records as they are.
    ''' </summary>
    Private Shared Sub Save()
        Try
            Dim json As String = JsonConvert.SerializeObject(_Groups.Values.ToList, Formatting.Indented)
            SafeFile.WriteAllTextSafely(DataLocationService.GetFilePath(FileName), json, System.Text.Encoding.UTF8)
        Catch ex As Exception
            Log("!!AnsrvrService.Save failed: " & ex.Message)
        End Try
    End Sub

End Class
