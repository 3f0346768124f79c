Imports Newtonsoft.Json
Imports System.Text

''' <summary>
''' Persistent store for the APRS messaging module: the message folders (inbox,
''' sent, drafts, deleted, bulletins and ANSRVR), plus the acknowledgement
''' state of sent messages.
''' </summary>
''' <remarks>
''' APRS messages live in memory while the application runs. This class is
''' where they are kept between runs: <see cref="Load"/> fills the in-memory
''' lists from the messages file and <see cref="Save"/> rewrites the
''' messages file whenever anything changes.
'''
''' Sent messages carry their own record of whether they have been
''' acknowledged by the other station (<see cref="AprsMessage.IsAcknowledged"/>),
''' so the ledger is saved along with everything else.
''' <see cref="TimeoutPendingOnStartup"/> marks every numbered sent message that
''' is neither acknowledged nor rejected as timed out.
''' </remarks>
Public NotInheritable Class MessageStore

    ''' <summary>
    ''' Name of the file holding the messages.
    ''' </summary>
    ''' <remarks>
    ''' A file name only; the full path comes from <c>DataLocationService.GetFilePath</c>.
    ''' </remarks>
    Private Const FileName As String = "PinPointMessages.json"

    ''' <summary>
    ''' How long a received bulletin is kept before it is discarded (in hours).
    ''' </summary>
    Private Const BulletinExpiryHours As Integer = 48

    ''' <summary>
    ''' Raised every time the store is written to the file.
    ''' </summary>
    Public Shared Event Changed As EventHandler

    ' The store itself. These folder lists are the live data of the module;
    ' the functions below change them and have a save done.

    ''' <summary>
    ''' Messages addressed to this station.
    ''' </summary>
    Public Shared ReadOnly Inbox As New List(Of AprsMessage)

    ''' <summary>
    ''' Messages this station has sent.
    ''' </summary>
    Public Shared ReadOnly Sent As New List(Of AprsMessage)

    ''' <summary>
    ''' Messages not yet sent, being worked on.
    ''' </summary>
    Public Shared ReadOnly Drafts As New List(Of AprsMessage)

    ''' <summary>
    ''' Messages moved to the deleted folder.
    ''' </summary>
    Public Shared ReadOnly Deleted As New List(Of AprsMessage)

    ''' <summary>
    ''' Bulletins that have been received.
    ''' </summary>
    ''' <remarks>
    ''' These are received messages addressed to "BLN..."; kept apart from the
    ''' personal messages so they cannot be mixed up with them.
    ''' </remarks>
    Public Shared ReadOnly Bulletins As New List(Of AprsMessage)

    ''' <summary>
    ''' Messages exchanged with ANSRVR, kept apart from the rest of the inbox.
    ''' </summary>
    Public Shared ReadOnly Ansrvr As New List(Of AprsMessage)

    ''' <summary>
    ''' Return the full path of the messages file.
    ''' </summary>
    Public Shared Function GetFilePath() As String
        Return DataLocationService.GetFilePath(FileName)
    End Function

    ''' <summary>
    ''' Load the messages from the file into the in-memory lists.
    ''' </summary>
    ''' <remarks>
    ''' If the file cannot be loaded, the lists are left as they are. Errors while
    ''' filling the lists are logged.
    ''' </remarks>
    Public Shared Sub Load()
        ' The failure status filled in by LoadJson is not read here. Only a Nothing result is
        ' acted on: when the file could not be loaded, every folder keeps whatever it already
        ' held.
        Dim failure As SafeFileLoadStatus
        Dim data As MessageStoreData = SafeFile.LoadJson(Of MessageStoreData)(GetFilePath(), failure)
        If data Is Nothing Then Return

        ' Each folder is cleared and refilled in turn. If an exception stops the sequence partway,
        ' the folders already handled hold the file's data and the later ones keep their previous
        ' contents.
        Try
            Inbox.Clear()
            Inbox.AddRange(data.Inbox)
            Sent.Clear()
            Sent.AddRange(data.Sent)
            Drafts.Clear()
            Drafts.AddRange(data.Drafts)
            Deleted.Clear()
            Deleted.AddRange(data.Deleted)
            Bulletins.Clear()
            Bulletins.AddRange(data.Bulletins)
            Ansrvr.Clear()
            ' The ANSRVR section is checked for Nothing so that a file written without it still
            ' loads, leaving the ANSRVR folder empty.
            If data.Ansrvr IsNot Nothing Then Ansrvr.AddRange(data.Ansrvr)
            ' This must run after the Inbox and Ansrvr lists are filled, because it moves messages
            ' from one into the other.
            MoveAnsrvrMessagesOutOfInbox()
        Catch ex As Exception
            functions.Log("!!MessageStore.Load: could not use everything in the saved messages: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gather up into the ANSRVR folder every message in the inbox that
    ''' belongs to ANSRVR traffic.
    ''' </summary>
    ''' <remarks>
    ''' Done when the file is read, so that ANSRVR messages kept in the inbox by
    ''' earlier runs get their proper place. The ANSRVR folder is then sorted
    ''' newest first.
    ''' </remarks>
    Private Shared Sub MoveAnsrvrMessagesOutOfInbox()
        ' ToList takes a snapshot of the matching messages, so removing them from Inbox in the
        ' loop below does not disturb the query while it is enumerated.
        Dim ansrvrReports As List(Of AprsMessage) = (From m In Inbox
                                                     Where AnsrvrProtocol.IsAnsrvrMessage(m)).ToList()
        If ansrvrReports.Count = 0 Then Return

        ' Each message is relabelled to the ANSRVR folder as well as moved, so its Folder property
        ' agrees with the list that holds it.
        For Each msg As AprsMessage In ansrvrReports
            Inbox.Remove(msg)
            msg.Folder = MessageFolder.Ansrvr
        Next

        Ansrvr.AddRange(ansrvrReports)
        ' Comparing b to a rather than a to b sorts in descending order. For example, timestamps
        ' 09:00, 11:00 and 10:00 end up as 11:00, 10:00, 09:00. List.Sort is not stable, so
        ' messages with equal timestamps may change places.
        Ansrvr.Sort(Function(a, b) b.Timestamp.CompareTo(a.Timestamp))
    End Sub

    ''' <summary>
    ''' Mark all these messages as read, and save once if any of them changed.
    ''' </summary>
    Public Shared Sub MarkAllRead(messages As IEnumerable(Of AprsMessage))
        ' Messages already read leave the flag false, so passing only read messages causes no file
        ' write and no Changed event.
        Dim changed As Boolean = False
        For Each msg As AprsMessage In messages
            If Not msg.IsRead Then
                msg.IsRead = True
                changed = True
            End If
        Next
        ' A single save covers the whole batch instead of one write per message.
        If changed Then Save()
    End Sub

    ''' <summary>
    ''' Write the current state of <see cref="Inbox"/>, <see cref="Sent"/>, and the other message lists to the file.
    ''' </summary>
    ''' <remarks>
    ''' A separate copy of each message list is placed into the file.
    ''' </remarks>
    Private Shared Sub WriteFile()
        Try
            ' Each list is copied into a new List for serialization. The message objects
            ' themselves are shared with the live folders.
            Dim data As New MessageStoreData With {
                .Inbox = New List(Of AprsMessage)(Inbox),
                .Sent = New List(Of AprsMessage)(Sent),
                .Drafts = New List(Of AprsMessage)(Drafts),
                .Deleted = New List(Of AprsMessage)(Deleted),
                .Bulletins = New List(Of AprsMessage)(Bulletins),
                .Ansrvr = New List(Of AprsMessage)(Ansrvr)
            }
            Dim json As String = JsonConvert.SerializeObject(data, Formatting.Indented)
            ' Any exception from serializing or writing is caught and logged here, so Save carries
            ' on and still raises Changed even when the file was not written.
            SafeFile.WriteAllTextSafely(GetFilePath(), json, Encoding.UTF8)
        Catch ex As Exception
            functions.Log("!!MessageStore.WriteFile: the messages could not be saved: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Add a message to the front of a folder and save.
    ''' </summary>
    Public Shared Sub Add(msg As AprsMessage, folder As MessageFolder)
        ' Add sets Folder directly instead of calling AssignFolder, so OriginalFolder is left as
        ' it was on the message.
        msg.Folder = folder
        ' Inserting at index 0 keeps each folder newest first, as long as messages are added
        ' through this method.
        GetList(folder).Insert(0, msg)
        Save()
    End Sub

    ''' <summary>
    ''' Move a message to another folder and save.
    ''' </summary>
    Public Shared Sub Move(msg As AprsMessage, destination As MessageFolder)
        ' The result of Remove is not checked. The message is inserted into the destination even
        ' if it was not found in the list named by its current Folder.
        GetList(msg.Folder).Remove(msg)
        ' AssignFolder runs before the message is inserted, because it reads the message's old
        ' Folder to record OriginalFolder when the destination is Deleted.
        AssignFolder(msg, destination)
        GetList(destination).Insert(0, msg)
        Save()
    End Sub

    ''' <summary>
    ''' Move all these messages from their folders to another folder,
    ''' removing them from their source folders, and save.
    ''' </summary>
    ''' <remarks>
    ''' Set <see cref="AprsMessage.OriginalFolder"/> so that the messages can be moved back to their original folder
    ''' if the destination is the Deleted folder.
    ''' </remarks>
    ''' <returns>The number of messages moved.</returns>
    Public Shared Function MoveMessages(messages As IEnumerable(Of AprsMessage),
                            destination As MessageFolder) As Integer
        Dim moved As New List(Of AprsMessage)
        For Each msg As AprsMessage In messages
            ' Messages already in the destination are skipped, so they are neither duplicated nor
            ' counted.
            If msg.Folder = destination Then Continue For

            Dim source = GetList(msg.Folder)
            ' Only messages actually found and removed from their source list are relabelled and
            ' moved. The returned count therefore excludes messages that were missing from their
            ' folder.
            If source.Remove(msg) Then
                AssignFolder(msg, destination)
                moved.Add(msg)
            End If
        Next
        ' When nothing moved, the method returns before saving, so no file write or Changed event
        ' happens.
        If moved.Count = 0 Then Return 0

        ' InsertRange keeps the input order at the top of the destination. For example, moving A
        ' then B into a Deleted folder holding [X] gives [A, B, X].
        GetList(destination).InsertRange(0, moved)
        Save()
        Return moved.Count
    End Function

    ''' <summary>
    ''' Move deleted messages back to the folders where they came from, in one operation.
    ''' </summary>
    ''' <param name="messages">Messages which will potentially be moved into other folders.</param>
    ''' <returns>Return the number of messages which were moved into other folders.</returns>
    Public Shared Function RestoreMessages(messages As IEnumerable(Of AprsMessage)) As Integer
        Dim restored As Integer = 0
        Dim changed As Boolean = False
        ' ToList snapshots the input, so a caller can pass the Deleted list itself while this loop
        ' removes items from it.
        For Each msg In messages.ToList()
            If msg.Folder <> MessageFolder.Deleted Then Continue For
            ' A deleted message with no recorded origin has nowhere to return to, so it stays in
            ' Deleted.
            If Not msg.OriginalFolder.HasValue Then Continue For
            Dim destination As MessageFolder = msg.OriginalFolder.Value
            ' An origin of Deleted would put the message straight back where it is, so it is
            ' skipped.
            If destination = MessageFolder.Deleted Then Continue For

            If Deleted.Remove(msg) Then
                AssignFolder(msg, destination)
                ' Each restored message is inserted at index 0 separately, so messages restored
                ' together appear in reverse input order. For example, restoring A then B to an
                ' Inbox holding [X] gives [B, A, X].
                GetList(destination).Insert(0, msg)
                restored += 1
                changed = True
            End If
        Next
        If changed Then Save()
        Return restored
    End Function

    ''' <summary>
    ''' Permanently delete these messages from the deleted folder.
    ''' </summary>
    ''' <remarks>
    ''' These messages are thrown away: this function does not move
    ''' them to any other folder. This function gives no opportunity to undo
    ''' the deletion.
    ''' </remarks>
    Public Shared Function DeletePermanently(messages As IEnumerable(Of AprsMessage)) As Integer
        Dim removed As Integer = 0
        ' The snapshot allows the Deleted list itself to be passed. Messages that are not in
        ' Deleted are ignored and not counted.
        For Each msg In messages.ToList()
            If Deleted.Remove(msg) Then
                removed += 1
            End If
        Next
        If removed > 0 Then Save()
        Return removed
    End Function

    ''' <summary>
    ''' Add the message to the destination folder by setting <see cref="AprsMessage.Folder"/>,
    ''' and if it is the Deleted folder also set <see cref="AprsMessage.OriginalFolder"/> so it can be restored.
    ''' </summary>
    ''' <param name="msg">The message which needs to be assigned to a folder.</param>
    ''' <param name="destination">The destination folder to which the message is assigned.</param>
    Private Shared Sub AssignFolder(msg As AprsMessage, destination As MessageFolder)
        ' When a message moves from Deleted to Deleted, its existing OriginalFolder is kept rather
        ' than overwritten with Deleted.
        If destination = MessageFolder.Deleted Then
            If msg.Folder <> MessageFolder.Deleted Then
                msg.OriginalFolder = msg.Folder
            End If
        Else
            ' Any other destination clears OriginalFolder, so only messages in Deleted carry a
            ' folder to restore to. For example, an Inbox message that is deleted gets
            ' OriginalFolder = Inbox; once restored, OriginalFolder is Nothing again.
            msg.OriginalFolder = Nothing
        End If
        msg.Folder = destination
    End Sub

    ''' <summary>
    ''' Permanently delete all the messages from the deleted folder.
    ''' </summary>
    ''' <remarks>
    ''' These messages are thrown away: this function does not move
    ''' them to any other folder. This function gives no opportunity to undo
    ''' the deletion.
    ''' </remarks>
    Public Shared Sub EmptyDeleted()
        ' This saves and raises Changed even when Deleted was already empty.
        Deleted.Clear()
        Save()
    End Sub

    ''' <summary>
    ''' Move all messages in one of the other folders into the deleted folder.
    ''' </summary>
    ''' <remarks>
    ''' Only moves the messages to the Deleted folder and sets <see cref="AprsMessage.OriginalFolder"/> which
    ''' allows the messages to be moved back to their original folder.
    ''' </remarks>
    Public Shared Sub MoveAllToDeleted(folder As MessageFolder)
        ' Without this guard, Deleted would be inserted into itself and then cleared, losing every
        ' deleted message.
        If folder = MessageFolder.Deleted Then Exit Sub

        ' Folder values that GetList does not recognise resolve to Inbox, so such a value empties
        ' the Inbox.
        Dim source As List(Of AprsMessage) = GetList(folder)
        If source.Count = 0 Then Exit Sub

        For Each msg In source
            ' Folders are assigned before the messages leave the source, while each message still
            ' has its old Folder to record as its origin.
            AssignFolder(msg, MessageFolder.Deleted)
        Next
        ' InsertRange copies the references before the source is cleared, so clearing the source
        ' does not empty Deleted. The source's order is kept at the top of Deleted.
        Deleted.InsertRange(0, source)
        source.Clear()
        Save()
    End Sub

    ''' <summary>
    ''' Add a bulletin to the bulletins folder. If the same bulletin is already
    ''' on file, update the one already there instead. Bulletins are received
    ''' (not sent) messages addressed to "BLN..." rather than to a station,
    ''' and they are kept apart from the personal messages.
    '''
    ''' The key that identifies a bulletin is the station that sent it, its
    ''' addressee and its number. A repeat carrying the same key and the same
    ''' words only gets the new arrival time and is not marked as unread again,
    ''' so a bulletin never appears twice. A revision, the same key with words
    ''' that differ, updates the body and the arrival time and is marked as
    ''' unread again.
    ''' </summary>
    Public Shared Sub UpsertBulletin(msg As AprsMessage)
        ' The key is normalised by trimming, treating the letter Ø as the digit 0 and uppercasing.
        ' For example, " k1abc" and "K1ABC" match. The message number is only trimmed, so its
        ' comparison is case-sensitive.
        Dim wantedFromCall As String = msg.FromCall.Trim().Replace("Ø", "0").ToUpper()
        Dim wantedToCall As String = msg.ToCall.Trim().Replace("Ø", "0").ToUpper()
        Dim wantedMsgNumber As String = msg.MsgNumber.Trim()

        ' At most one stored bulletin is taken as the match: the first one in folder order.
        Dim existing As AprsMessage = (From m In Bulletins
                                       Where m.FromCall.Trim().Replace("Ø", "0").ToUpper() = wantedFromCall AndAlso
                                             m.ToCall.Trim().Replace("Ø", "0").ToUpper() = wantedToCall AndAlso
                                             m.MsgNumber.Trim() = wantedMsgNumber).FirstOrDefault()
        If existing Is Nothing Then
            ' A new bulletin goes to the top of the folder. Its FirstSeen is set only here, so
            ' later repeats never change it.
            msg.Folder = MessageFolder.Bulletins
            ' The message's Timestamp is the time we saw it.
            msg.FirstSeen = msg.Timestamp
            Bulletins.Insert(0, msg)
        Else
            ' A bulletin arrives over the air many times, and its Timestamp is
            ' the time of arrival. A repeat that says nothing new only gets the
            ' new arrival time; a revision, words that differ, also gets the new
            ' body and is marked as unread.
            If existing.Body = msg.Body Then
                existing.Timestamp = msg.Timestamp
            Else
                existing.Body = msg.Body
                existing.Timestamp = msg.Timestamp
                existing.IsRead = False
            End If
        End If
        ' The store is saved on every call, including a repeat that only refreshes the arrival
        ' time.
        Save()
    End Sub

    ''' <summary>
    ''' Remove any bulletin which our station last received more than 48 hours ago.
    ''' </summary>
    ''' <remarks>
    ''' Bulletins do not stay on the list forever. This function deletes bulletins whose
    ''' arrival time is more than 48 hours ago.
    ''' </remarks>
    ''' <returns>True if any bulletin was removed.</returns>
    Public Shared Function ExpireStaleBulletins() As Boolean
        ' DateTime.Now is local time, so Timestamp is compared as local time. For example, at
        ' 10:00 on Wednesday the cutoff is 10:00 on Monday, and a bulletin stamped 09:59 on Monday
        ' is removed.
        Dim cutoff As DateTime = DateTime.Now.AddHours(-BulletinExpiryHours)
        ' Because each repeat refreshes Timestamp in UpsertBulletin, a bulletin still being heard
        ' over the air is never expired by this check.
        Dim removed As Integer = Bulletins.RemoveAll(Function(m) m.Timestamp < cutoff)
        If removed > 0 Then Save()
        Return removed > 0
    End Function

    ''' <summary>
    ''' Mark a message as read and save.
    ''' </summary>
    Public Shared Sub MarkRead(msg As AprsMessage)
        ' Returning early when nothing changes avoids a file write and a Changed event.
        If msg.IsRead Then Return
        msg.IsRead = True
        Save()
    End Sub

    ''' <summary>
    ''' Mark a message as unread and save.
    ''' </summary>
    Public Shared Sub MarkUnread(msg As AprsMessage)
        ' As in MarkRead, a message that is already unread causes no save.
        If Not msg.IsRead Then Return
        msg.IsRead = False
        Save()
    End Sub

    ' +++++++++++++++++++
    ' Looking up the lists of messages for easy return to a caller
    ' +++++++++++++++++++

    ''' <summary>
    ''' Give back a reference to the list itself for the given folder, not a
    ''' copy, so that changing the list changes the store directly.
    ''' </summary>
    Public Shared Function GetList(folder As MessageFolder) As List(Of AprsMessage)
        ' The live list is returned, so callers that add or remove through it bypass Save and must
        ' call Save themselves for the change to reach the file.
        Select Case folder
            Case MessageFolder.Inbox
                Return Inbox
            Case MessageFolder.Sent
                Return Sent
            Case MessageFolder.Drafts
                Return Drafts
            Case MessageFolder.Deleted
                Return Deleted
            Case MessageFolder.Bulletins
                Return Bulletins
            Case MessageFolder.Ansrvr
                Return Ansrvr
            Case Else
                ' Any folder value not listed above resolves to the Inbox list.
                Return Inbox
        End Select
    End Function

    ''' <summary>
    ''' Number of unread messages in the folder.
    ''' </summary>
    Public Shared Function UnreadCount(folder As MessageFolder) As Integer
        ' The count is recomputed by scanning the folder on every call; nothing is cached.
        Return (From m In GetList(folder) Where Not m.IsRead).Count()
    End Function

    ' +++++++++++++++++++
    ' The sent folder and the ledger of acknowledgements
    ' +++++++++++++++++++

    ''' <summary>
    ''' Mark a sent message as acknowledged and save. Return False if no such message was found.
    ''' </summary>
    ''' <param name="msgNumber">The message number is compared trimmed and in uppercase.</param>
    Public Shared Function AcknowledgeMessage(msgNumber As String, remoteCall As String) As Boolean
        Dim msg As AprsMessage = FindSentMessage(msgNumber, remoteCall)
        ' The caller's False tells it that no sent message matched both the number and the remote
        ' station.
        If msg Is Nothing Then Return False
        ' A message that is already acknowledged still returns True, without a second save. The
        ' rejected and timed-out flags are left as they are.
        If msg.IsAcknowledged Then Return True
        msg.IsAcknowledged = True
        Save()
        Return True
    End Function

    ''' <summary>
    ''' Mark a sent message as rejected and save. Return False if no such message was found.
    ''' </summary>
    Public Shared Function RejectMessage(msgNumber As String, remoteCall As String) As Boolean
        Dim msg As AprsMessage = FindSentMessage(msgNumber, remoteCall)
        If msg Is Nothing Then Return False
        ' As with acknowledgement, a repeated rejection returns True without saving again, and the
        ' other flags are untouched.
        If msg.IsRejected Then Return True
        msg.IsRejected = True
        Save()
        Return True
    End Function

    ''' <summary>
    ''' Set all the numbered sent messages without ACK or REJ receipts to timed out.
    ''' </summary>
    Public Shared Sub TimeoutPendingOnStartup()
        Dim changed As Boolean = False
        For Each msg In Sent
            ' Messages without a number are skipped, since only numbered messages take part in the
            ' ACK/REJ exchange. In Visual Basic a Nothing string also equals "", so a Nothing
            ' MsgNumber is skipped too.
            If msg.MsgNumber = "" Then Continue For
            ' Messages already timed out are skipped, so a run where everything is settled causes
            ' no save.
            If msg.IsAcknowledged OrElse msg.IsRejected OrElse msg.IsTimedOut Then Continue For
            msg.IsTimedOut = True
            changed = True
        Next
        ' This is meant to be called once after Load, and it saves at most once for the whole
        ' folder.
        If changed Then Save()
    End Sub

    ''' <summary>
    ''' Mark a message as timed out, and save. Do nothing if no message is found,
    ''' or if it is already timed out.
    ''' </summary>
    ''' <param name="msgNumber">The message number of the timed-out message.</param>
    Public Shared Sub TimeoutMessage(msgNumber As String)
        ' Unlike FindSentMessage, this matches on the message number alone, with the same Ø-to-0,
        ' trimmed, uppercase normalisation.
        Dim wantedMsgNumber As String = msgNumber.Trim().Replace("Ø", "0").ToUpper()
        ' When several sent messages share the number, only the first in folder order is timed
        ' out. Messages added through Add sit at the top, so that is the most recently added.
        Dim msg As AprsMessage = (From m In Sent
                                  Where m.MsgNumber.Trim().Replace("Ø", "0").ToUpper() = wantedMsgNumber).FirstOrDefault()
        ' An already timed-out match returns without saving.
        If msg Is Nothing OrElse msg.IsTimedOut = True Then Exit Sub
        msg.IsTimedOut = True
        Save()
    End Sub

    ''' <summary>
    ''' Find a sent message, based ON BOTH the message number and also the call sign of the station.
    ''' </summary>
    Private Shared Function FindSentMessage(msgNumber As String, remoteCall As String) As AprsMessage
        ' Both keys are normalised the same way as the stored values: trimmed, Ø read as 0, and
        ' uppercased.
        Dim wantedMsgNumber As String = msgNumber.Trim().Replace("Ø", "0").ToUpper()
        Dim wantedRemoteCall As String = remoteCall.Trim().Replace("Ø", "0").ToUpper()
        ' The remote call is compared with ToCall, because in a sent message the remote station is
        ' the addressee. The first match in folder order is returned, or Nothing.
        Return (From m In Sent
                Where m.MsgNumber.Trim().Replace("Ø", "0").ToUpper() = wantedMsgNumber AndAlso
                      m.ToCall.Trim().Replace("Ø", "0").ToUpper() = wantedRemoteCall).FirstOrDefault()
    End Function

    ' ++++++++++
    ' Saving the store
    ' ++++++++++

    ''' <summary>
    ''' Save the current state of <c>MessageStore</c> and raise <see cref="Changed"/>.
    ''' </summary>
    Public Shared Sub Save()
        ' Save the state of the messages.
        WriteFile()

        ' Raise the Changed event so that anything keeping its own copy of the
        ' messages can update.
        Try
            ' The sender is Nothing because the event is Shared. Handlers run in order, and one
            ' that throws stops the later ones; the exception is logged rather than passed back to
            ' whichever operation called Save.
            RaiseEvent Changed(Nothing, EventArgs.Empty)
        Catch ex As Exception
            functions.Log("!!MessageStore.Changed handler failed: " & ex.Message)
        End Try

    End Sub

End Class
