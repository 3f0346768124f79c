''' <summary>
''' The block-list actions. Each one owns the dialogs and the save result message, so the
''' callers stay one-liners.
''' </summary>
Friend Module BlocklistActions
    ''' <summary>
    ''' One window instance is kept across calls and rebuilt once it has been disposed.
    ''' </summary>
    Private _blocklistForm As BlocklistForm

    ''' <summary>Opens (or raises) the single block-list window.</summary>
    Friend Sub ShowBlocklistWindow(ByVal owner As Form)
        Try
            ' A new window is made when none exists yet or the old one was closed, since closing a
            ' modeless form disposes it.
            If _blocklistForm Is Nothing OrElse _blocklistForm.IsDisposed Then
                _blocklistForm = New BlocklistForm()
                _blocklistForm.Show(owner)
            Else
                ' An existing window takes the latest caller as its owner, is restored if
                ' minimised, and is brought to the front.
                _blocklistForm.Owner = owner
                If _blocklistForm.WindowState = FormWindowState.Minimized Then _blocklistForm.WindowState = FormWindowState.Normal
                _blocklistForm.Show()
                _blocklistForm.Activate()
            End If
        Catch ex As Exception
            log("!!BlocklistActions.ShowBlocklistWindow: " & ex.Message)
            MessageBox.Show(owner, "The block list could not be opened: " & ex.Message, "Block List", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>True if a "Block Sender" item should be offered for these senders.</summary>
    Friend Function CanBlocklistAny(ByVal senders As IEnumerable(Of String)) As Boolean
        ' Example: senders "k0jch-0", "K0JCH" and "" give one blockable call sign, K0JCH.
        Return GetBlockableCallsigns(senders).Count > 0
    End Function

    ''' <summary>The distinct, blockable call signs among a set of senders, normalised - empty
    ''' or invalid entries, own call sign and ANSRVR removed.</summary>
    Friend Function GetBlockableCallsigns(ByVal senders As IEnumerable(Of String)) As List(Of String)
        ' Normalising first lets Distinct collapse variants such as "k0jch-0" and "K0JCH". Refused
        ' call signs (malformed, own, group server) are dropped.
        Return senders.Select(Function(s) BlocklistService.Normalize(s)) _
            .Where(Function(s) BlocklistService.GetRefusalReason(s) = String.Empty) _
            .Distinct().ToList()
    End Function

    ''' <summary>The shared Block Sender path: the unblockable senders drop out, the rest are
    ''' offered in the entry dialog and added.</summary>
    Friend Sub BlocklistSenders(ByVal owner As IWin32Window, ByVal senders As IEnumerable(Of String))
        Try
            Dim callsigns As List(Of String) = GetBlockableCallsigns(senders)
            ' No dialog opens when nothing can be blocked.
            If callsigns.Count = 0 Then Return

            Using blocklistDialog As New BlocklistEntryDialog(callsigns)
                If blocklistDialog.ShowDialog(owner) <> DialogResult.OK Then Return

                Dim isSaved As Boolean = True
                For Each callsign As String In blocklistDialog.Callsigns
                    ' Add comes before AndAlso so it is never short-circuited: every call sign is
                    ' added, and isSaved ends False if any save failed.
                    isSaved = BlocklistService.Add(callsign, blocklistDialog.IsAllSsids, blocklistDialog.Note) AndAlso isSaved
                    log("Blocklist: added " & callsign & If(blocklistDialog.IsAllSsids, " (all SSIDs)", String.Empty))
                Next
                ' Messages are moved only after every add, using the call signs exactly as the
                ' dialog returns them.
                If blocklistDialog.IsMovingMessages Then MoveReceivedMessagesToDeleted(blocklistDialog.Callsigns, blocklistDialog.IsAllSsids)

                ReportSaveResult(owner, isSaved)
            End Using
        Catch ex As Exception
            ' A refusal thrown by Add ends the loop here, and the call signs already added stay in
            ' the list.
            ReportFailure(owner, NameOf(BlocklistSenders), ex)
        End Try
    End Sub

    ''' <summary>Adds a new entry (Nothing) or edits one, then reports a failed save.</summary>
    Friend Sub AddOrEditEntry(ByVal owner As IWin32Window, ByVal existing As BlocklistEntry)
        Try
            ' When existing is Nothing, the dialog opens empty for a new entry.
            Using blocklistDialog As New BlocklistEntryDialog(existing)
                If blocklistDialog.ShowDialog(owner) <> DialogResult.OK Then Return

                ' This path uses only the first call sign from the dialog.
                Dim callsign As String = blocklistDialog.Callsigns(0)
                Dim isSaved As Boolean = If(existing Is Nothing,
                    BlocklistService.Add(callsign, blocklistDialog.IsAllSsids, blocklistDialog.Note),
                    BlocklistService.Update(existing, callsign, blocklistDialog.IsAllSsids, blocklistDialog.Note))
                log("Blocklist: saved entry " & callsign & If(blocklistDialog.IsAllSsids, " (all SSIDs)", String.Empty))
                If blocklistDialog.IsMovingMessages Then MoveReceivedMessagesToDeleted(blocklistDialog.Callsigns, blocklistDialog.IsAllSsids)

                ReportSaveResult(owner, isSaved)
            End Using
        Catch ex As Exception
            ReportFailure(owner, NameOf(AddOrEditEntry), ex)
        End Try
    End Sub

    ''' <summary>The send attempt gate. A blocked target leads to a prompt, which also offers
    ''' unblocking. Returns True when the send is to proceed.</summary>
    Friend Function ConfirmSendTo(ByVal owner As IWin32Window, ByVal toCallsign As String) As Boolean
        Try
            ' FindEntry returns Nothing for refused call signs, so sends to the user's own or the
            ' group server's call signs are never held up.
            Dim entry As BlocklistEntry = BlocklistService.FindEntry(toCallsign)
            If entry Is Nothing Then Return True

            Using sendPrompt As New BlocklistSendPromptDialog(toCallsign, entry)
                Select Case sendPrompt.ShowDialog(owner)
                    ' Yes unblocks and then sends. The save result of the removal is reported, but
                    ' the send goes ahead either way.
                    Case DialogResult.Yes
                        ReportSaveResult(owner, BlocklistService.Remove({entry}))
                        log("Blocklist: removed " & entry.Callsign & " before sending")
                        Return True
                    Case DialogResult.No
                        Return True
                    ' Any result other than Yes or No cancels the send.
                    Case Else
                        Return False
                End Select
            End Using
        Catch ex As Exception
            log("!!BlocklistActions.ConfirmSendTo: " & ex.Message)
            ' On any error the send is allowed, and only a log line is written.
            Return True
        End Try
    End Function

    ''' <summary>Moves the messages already received from the blocked senders to Deleted.</summary>
    Private Sub MoveReceivedMessagesToDeleted(ByVal callsigns As List(Of String), ByVal isAllSsids As Boolean)
        ' Lookup entries are rebuilt from the dialog values. With all SSIDs, K0JCH-7 becomes K0JCH
        ' and catches every SSID; otherwise the call sign is used as given.
        Dim entries As List(Of BlocklistEntry) = callsigns.Select(
            Function(c) New BlocklistEntry With {.Callsign = If(isAllSsids, BlocklistService.GetBaseCallsign(c), c), .IsAllSsids = isAllSsids}).ToList()
        ' The Inbox, Bulletins and Ansrvr folders are searched. Messages from refused senders
        ' never move, even when an entry matches them.
        Dim fromSender As List(Of AprsMessage) = MessageStore.Inbox.Concat(MessageStore.Bulletins).Concat(MessageStore.Ansrvr).
            Where(Function(m) BlocklistService.GetRefusalReason(m.FromCall) = String.Empty AndAlso
                  entries.Any(Function(e) BlocklistService.Matches(e, m.FromCall))).ToList()
        If fromSender.Count = 0 Then Return

        ' The messaging window and the main status label are then refreshed to reflect the move.
        MessageStore.MoveMessages(fromSender, MessageFolder.Deleted)
        My.Forms.MessagingForm.RefreshAfterBlocklist()
        My.Forms.Main.UpdateMsgStatusLabel()
    End Sub

    ''' <summary>Warns when a change could not be saved to disk.</summary>
    Friend Sub ReportSaveResult(ByVal owner As IWin32Window, ByVal isSaved As Boolean)
        If Not isSaved Then
            MessageBox.Show(owner, "The block list could not be saved to disk. The change applies now but will be lost when PinPoint APRS closes.", "Block List", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' The log line names the failing action, and the message box shows the exception text.
    ''' </summary>
    Private Sub ReportFailure(ByVal owner As IWin32Window, ByVal source As String, ByVal ex As Exception)
        log("!!BlocklistActions." & source & ": " & ex.Message)
        MessageBox.Show(owner, "The block list could not be changed: " & ex.Message, "Block List", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Module
