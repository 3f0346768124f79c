Partial Public Class Main
    Inherits Form

#Region "Messaging: opening, composing and sending"

    ''' <summary>
    ''' True when the operator chose one conversation window per station in Options; the Single
    ''' layout writes every message in the ComposeMessage dialog and reads them in the Messages
    ''' window.
    ''' </summary>
    Public Shared ReadOnly Property IsThreadLayoutChosen As Boolean
        Get
            Return My.Settings.messagingWindowLayout = MessagingLayoutThread
        End Get
    End Property

    ''' <summary>
    ''' The key of a message in _pendingRetries. The addressee is compared without case, so an
    ''' ack from "n0call" clears the entry of a message sent to "N0CALL"; for example "N0CALL|42".
    ''' </summary>
    Private Shared Function PendingRetryKey(toCall As String, msgNumber As String) As String
        Return If(toCall, String.Empty).Trim().ToUpperInvariant() & "|" & If(msgNumber, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' True while the message is still resent automatically, waiting for its ack.
    ''' </summary>
    Friend Function HasPendingRetry(msg As AprsMessage) As Boolean
        Return _pendingRetries.ContainsKey(PendingRetryKey(msg.ToCall, msg.MsgNumber))
    End Function

    ''' <summary>
    ''' False for the addressees nobody answers one to one: bulletins (BLN...), broadcasts such as
    ''' CQ or QST, the fixed NWS addressees and the gateways and ANSRVR, whose traffic is no
    ''' conversation with one station. WLNK is a conversation, so it gets a thread.
    ''' </summary>
    Friend Shared Function IsConversationAddressee(callsign As String) As Boolean
        Dim addressee As String = If(callsign, String.Empty).Trim().ToUpperInvariant()
        If addressee = String.Empty OrElse addressee.StartsWith("BLN", StringComparison.Ordinal) Then Return False
        If _groupBroadcastAddressees.Contains(addressee) OrElse _nwsFixedLiteralAddressees.Contains(addressee) Then Return False
        Return Not GatewayAddressees.Contains(addressee)
    End Function

    ''' <summary>
    ''' Why a connection cannot send a message now, or "" when it can. APRS-IS takes messages only
    ''' after a login with a verified passcode.
    ''' </summary>
    Friend Function GetMessageUnavailableReason(dest As BeaconDestination) As String
        If dest = BeaconDestination.AprsIs Then
            If Not _APRSISConnected Then Return MessageNotConnectedReasonText
            If Not _iGateLoggedIn Then Return MessageNoPasscodeReasonText
            Return String.Empty
        End If
        ' Tnc1 and Tnc2 are numbered 1 and 2, the TNC numbers.
        Return If(IsTncConnectedFor(CInt(dest)), String.Empty, MessageNotConnectedReasonText)
    End Function

    ''' <summary>
    ''' The label of a "Send via" choice, e.g. "TNC 1" or "APRS-IS (not logged in with a passcode)".
    ''' </summary>
    Friend Function GetMessageDestinationText(dest As BeaconDestination) As String
        Dim name As String = If(dest = BeaconDestination.AprsIs, "APRS-IS", TncDisplayName(CInt(dest)))
        Dim reason As String = GetMessageUnavailableReason(dest)
        Return If(reason = String.Empty, name, name & " " & reason)
    End Function

    ''' <summary>
    ''' Where a message to toCall goes when the operator has not chosen: back the way the earlier
    ''' message came in, else the way the station was last heard, else the first connection that
    ''' can send. A way that cannot send now is passed over.
    ''' </summary>
    Friend Shared Function GetDefaultMessageDestination(toCall As String, earlier As AprsMessage, available As List(Of BeaconDestination)) As BeaconDestination
        If earlier IsNot Nothing Then
            Dim cameIn As BeaconDestination = If(earlier.Via = MessageVia.AprsIs, BeaconDestination.AprsIs,
                                                 If(earlier.TncPort = 2, BeaconDestination.Tnc2, BeaconDestination.Tnc1))
            If available.Contains(cameIn) Then Return cameIn
        End If

        Dim callsign As String = If(toCall, String.Empty).Trim()
        If callsign <> String.Empty AndAlso stations.Contains(callsign) Then
            Dim heard As Report = CType(stations(callsign), Report)
            Dim heardOn As BeaconDestination = If(heard.source = dataSource.APRSIS, BeaconDestination.AprsIs,
                                                  If(heard.tncNumber = 2, BeaconDestination.Tnc2, BeaconDestination.Tnc1))
            If available.Contains(heardOn) Then Return heardOn
        End If

        Return If(available.Count > 0, available(0), BeaconDestination.Tnc1)
    End Function

    ''' <summary>
    ''' Brings a "Send via" row of the thread and group windows in line with the connections, as
    ''' ComposeMessage does with its own choices, and checks the default for toCall when no usable
    ''' choice is checked. Returns True when at least one connection can send.
    ''' </summary>
    Friend Function RefreshSendVia(sendVia As AnsrvrSendViaPanel, toCall As String, earlier As AprsMessage) As Boolean
        Dim available As New List(Of BeaconDestination)()
        For Each choice In {BeaconDestination.Tnc1, BeaconDestination.Tnc2, BeaconDestination.AprsIs}
            ' TNC 2 is offered only when two TNCs are in use.
            Dim isShown As Boolean = (choice <> BeaconDestination.Tnc2) OrElse TncSettings.IsDualTncInUse
            Dim isAvailable As Boolean = isShown AndAlso GetMessageUnavailableReason(choice) = String.Empty
            sendVia.SetChoice(choice, GetMessageDestinationText(choice), isShown, isAvailable)
            If isAvailable Then available.Add(choice)
        Next
        sendVia.SetNoteVisible(available.Count = 0)
        If available.Count > 0 AndAlso Not sendVia.SelectedDestination.HasValue Then
            sendVia.SelectedDestination = GetDefaultMessageDestination(toCall, earlier, available)
        End If
        Return available.Count > 0
    End Function

    ''' <summary>
    ''' Sends a message the operator wrote and files it at the top of Sent. A numbered message then
    ''' waits in _pendingRetries, so RetryTimer_Tick resends it until the ack arrives or it times
    ''' out; a bulletin has no number and is sent once. A draft being sent moves to Sent itself.
    ''' </summary>
    Friend Sub SendNewMessage(toCall As String, body As String, msgNumber As String, destination As BeaconDestination,
                              Optional draft As AprsMessage = Nothing)
        Dim source As dataSource = If(destination = BeaconDestination.AprsIs, dataSource.APRSIS, dataSource.RF)
        Dim tncNumber As Integer = If(destination = BeaconDestination.Tnc2, 2, 1)
        sendMessage(toCall, body, msgNumber, source, tncNumber, False)

        Dim msg As AprsMessage = If(draft, New AprsMessage())
        msg.FromCall = My.Settings.aprsMyCallsign
        msg.ToCall = toCall
        msg.Body = body
        msg.MsgNumber = msgNumber
        msg.Timestamp = DateTime.Now
        msg.FirstSeen = msg.Timestamp
        msg.Via = If(source = dataSource.APRSIS, MessageVia.AprsIs, MessageVia.RF)
        msg.TncPort = tncNumber
        msg.IsRead = True
        If draft Is Nothing Then
            MessageStore.Add(msg, MessageFolder.Sent)
        Else
            MessageStore.Move(msg, MessageFolder.Sent)
        End If

        If msgNumber <> String.Empty Then
            _pendingRetries(PendingRetryKey(toCall, msgNumber)) = New PendingRetry() With {
                .ToCall = toCall,
                .Body = body,
                .MsgNumber = msgNumber,
                .Source = source,
                .TncNumber = tncNumber,
                .RetryCount = 0,
                .NextRetryAt = DateTime.Now.AddSeconds(RetryDelays(0))
            }
        End If
        MessagingForm.OnStoreChanged(MessageFolder.Sent)
    End Sub

    ''' <summary>
    ''' Opens the ComposeMessage dialog filled with these fields. action "WRITE" writes a message,
    ''' "WRITEBULLETIN" a bulletin (sent without a number). Send passes the text to sendMessage on
    ''' the chosen connection with the number shown, which is the next message number; Save Draft
    ''' files it in Drafts. A draft given here is updated or sent in place.
    ''' </summary>
    Friend Sub EditMessage(fromCall As String, toCall As String, body As String, msgNumber As String, action As String,
                           earlier As AprsMessage, draft As AprsMessage)
        Try
            Using compose As New ComposeMessage()
                ' _action must be set before the dialog loads; Cancel leaves it at this value.
                compose.Action = action
                compose.FromCallsign = fromCall
                compose.ToCallsign = toCall
                compose.MessageBody = body
                compose.MessageNumber = msgNumber
                compose.EarlierMessage = earlier
                compose.IsEditingDraft = draft IsNot Nothing
                compose.ShowDialog()

                Select Case ComposeMessage._action
                    Case "SEND"
                        If Not BlocklistActions.ConfirmSendTo(Me, compose.ToCallsign) Then Exit Select
                        Dim number As String = If(action = "WRITEBULLETIN", String.Empty, compose.MessageNumber.Trim())
                        SendNewMessage(compose.ToCallsign, compose.MessageBody, number, compose.SelectedDestination, draft)
                    Case "SAVEDRAFT"
                        Dim saved As AprsMessage = If(draft, New AprsMessage())
                        saved.FromCall = compose.FromCallsign
                        saved.ToCall = compose.ToCallsign
                        saved.Body = compose.MessageBody
                        saved.Timestamp = DateTime.Now
                        saved.IsRead = True
                        If draft Is Nothing Then MessageStore.Add(saved, MessageFolder.Drafts) Else MessageStore.Save()
                        MessagingForm.OnStoreChanged(MessageFolder.Drafts)
                End Select
            End Using
        Catch ex As Exception
            Log("!!EditMessage: " & ex.Message)
            EventsList.Write("The message window could not be opened: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a message to callsign ("" lets the operator type the addressee): its conversation
    ''' window in the Thread layout, otherwise the ComposeMessage dialog.
    ''' </summary>
    Friend Sub OpenMessageTo(callsign As String, earlier As AprsMessage)
        If IsThreadLayoutChosen AndAlso IsConversationAddressee(callsign) Then
            OpenMessageThread(callsign)
        Else
            EditMessage(My.Settings.aprsMyCallsign, If(callsign, String.Empty), String.Empty, _messageNumber.ToString, "WRITE", earlier, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Shows the conversation window of callsign, building it on first use or after it was closed.
    ''' </summary>
    Friend Sub OpenMessageThread(callsign As String)
        Try
            Dim key As String = callsign.Trim().ToUpperInvariant()
            Dim threadForm As MessageThreadForm = Nothing
            If Not _messageThreads.TryGetValue(key, threadForm) OrElse threadForm.IsDisposed Then
                threadForm = New MessageThreadForm(key)
                _messageThreads(key) = threadForm
            End If
            If threadForm.WindowState = FormWindowState.Minimized Then threadForm.WindowState = FormWindowState.Normal
            threadForm.Show()
            threadForm.BringToFront()
            threadForm.Activate()
        Catch ex As Exception
            Log("!!OpenMessageThread: " & ex.Message)
            EventsList.Write("The conversation with " & callsign & " could not be opened: " & ex.Message, EventSeverity.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Answers the sender of a group-chat message privately, back the way the message came in.
    ''' </summary>
    Friend Sub OpenDirectReply(message As AprsMessage)
        OpenMessageTo(message.FromCall, message)
    End Sub

    ''' <summary>
    ''' Runs from the map context menu: a message to the station the menu was opened on.
    ''' </summary>
    Private Sub SendMessageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SendMessageToolStripMenuItem.Click
        If _contextMenuCallsign = "" Then Exit Sub
        ' The marker's tag shows a slashed zero Ø; the addressee is sent with the digit 0, as APRS-IS knows it.
        OpenMessageTo(_contextMenuCallsign.Replace("Ø", "0"), Nothing)
    End Sub

#End Region

End Class
