Imports System.IO
Imports Newtonsoft.Json

''' <summary>
''' Single source of truth for all APRS messages.
''' Stores Inbox, Sent, Drafts, Deleted, and Bulletins to PinPointMessages.json
''' in the user Documents folder. Raises Changed so any subscriber (e.g. a
''' message-form instance that didn't create a given message) can update its UI.
''' </summary>
Public NotInheritable Class MessageStore

    Private Const FileName As String = "PinPointMessages.json"

    ''' <summary>Bulletins are removed after this many hours.</summary>
    Private Const BulletinExpiryHours As Integer = 48

    Public Shared ReadOnly Inbox    As New List(Of AprsMessage)
    Public Shared ReadOnly Sent     As New List(Of AprsMessage)
    Public Shared ReadOnly Drafts   As New List(Of AprsMessage)
    Public Shared ReadOnly Deleted  As New List(Of AprsMessage)
    Public Shared ReadOnly Bulletins As New List(Of AprsMessage)

    ' Set when the existing file could not be read, so it is copied aside before the first write.
    Private Shared loadFailed As Boolean

    Public Shared Function GetFilePath() As String
        ' Personal is the user's Documents folder.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), FileName)
    End Function

    ''' <summary>
    ''' Must be called once at startup — before any message form is opened.
    ''' </summary>
    Public Shared Sub Load()
        Dim path = GetFilePath()
        ' A missing file, a blank file or JSON that deserializes to Nothing all leave the lists as
        ' they are.
        If Not File.Exists(path) Then Return
        Try
            Dim json = File.ReadAllText(path, System.Text.Encoding.UTF8)
            If String.IsNullOrWhiteSpace(json) Then Return
            Dim d = JsonConvert.DeserializeObject(Of MessageStoreData)(json)
            If d Is Nothing Then Return
            ' Each list is cleared before refilling, so calling Load twice does not duplicate
            ' messages.
            Inbox.Clear()     : Inbox.AddRange(d.Inbox)
            Sent.Clear()      : Sent.AddRange(d.Sent)
            Drafts.Clear()      : Drafts.AddRange(d.Drafts)
            Deleted.Clear()    : Deleted.AddRange(d.Deleted)
            Bulletins.Clear()  : Bulletins.AddRange(d.Bulletins)
        Catch ex As Exception
            ' Corrupt file — start fresh, keeping a copy of it before it is next overwritten
            loadFailed = True
            functions.Log("!!MessageStore.Load failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fired after every mutation so any open form (sender OR receiver of a message)
    ''' can update its UI. The handler MUST marshal to the UI thread itself (e.g. via
    ''' InvokeRequired / BeginInvoke) because Save may be called from a packet
    ''' processing thread.
    ''' </summary>
    Public Shared Event Changed As EventHandler

    Public Shared Sub Save()
        ' The file is written before Changed is raised, so handlers run after the new state is on
        ' disk.
        WriteFile()
        ' A throwing handler is logged and not passed back to the mutation's caller. The handlers
        ' after it in the invocation list are skipped.
        Try
            RaiseEvent Changed(Nothing, EventArgs.Empty)
        Catch ex As Exception
            functions.Log("!!MessageStore.Changed handler failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Mark <paramref name="messages"/> read and persist once.</summary>
    Public Shared Sub MarkAllRead(messages As IEnumerable(Of AprsMessage))
        ' Saving is deferred until the loop ends, so a batch costs at most one write and one
        ' Changed event, and none when nothing changed.
        Dim changed = False
        For Each msg In messages
            If Not msg.IsRead Then
                msg.IsRead = True
                changed = True
            End If
        Next
        If changed Then Save()
    End Sub

    Private Shared Sub WriteFile()
        Try
            ' Each folder is copied into a new list and the copies are serialized.
            Dim d As New MessageStoreData With {
                .Inbox = New List(Of AprsMessage)(Inbox),
                .Sent = New List(Of AprsMessage)(Sent),
                .Drafts = New List(Of AprsMessage)(Drafts),
                .Deleted = New List(Of AprsMessage)(Deleted),
                .Bulletins = New List(Of AprsMessage)(Bulletins)
            }
            Dim json = JsonConvert.SerializeObject(d, Formatting.Indented)
            If loadFailed Then
                If File.Exists(GetFilePath()) Then File.Copy(GetFilePath(), GetFilePath() & ".bak", True)
                loadFailed = False
            End If
            File.WriteAllText(GetFilePath(), json, System.Text.Encoding.UTF8)
        Catch ex As Exception
            functions.Log("!!MessageStore.WriteFile failed: " & ex.Message)
        End Try
    End Sub

    ' ── Mutations ─────────────────────────────────────────────────────────────

    ''' <summary>Adds a message to <paramref name="folder"/> and saves.</summary>
    Public Shared Sub Add(msg As AprsMessage, folder As MessageFolder)
        msg.Folder = folder
        GetList(folder).Insert(0, msg)
        Save()
    End Sub

    ''' <summary>Moves a message to <paramref name="destination"/> and saves.</summary>
    Public Shared Sub Move(msg As AprsMessage, destination As MessageFolder)
        ' The message must come out of its current list before AssignFolder changes msg.Folder. In
        ' the other order the lookup would hit the destination list instead.
        GetList(msg.Folder).Remove(msg)
        AssignFolder(msg, destination)
        GetList(destination).Insert(0, msg)
        Save()
    End Sub

    ''' <summary>
    ''' Moves <paramref name="messages"/> to <paramref name="destination"/> with a single
    ''' save. Returns the count moved.
    ''' </summary>
    Public Shared Function MoveMessages(messages As IEnumerable(Of AprsMessage),
                                 destination As MessageFolder) As Integer
        Dim moved As New List(Of AprsMessage)
        For Each msg In messages
            ' Messages already in the destination are skipped so they are not inserted there a
            ' second time.
            If msg.Folder = destination Then Continue For
            ' Only messages actually found in their folder's list are moved, so a stale reference
            ' is never added to the destination.
            If GetList(msg.Folder).Remove(msg) Then
                AssignFolder(msg, destination)
                moved.Add(msg)
            End If
        Next
        If moved.Count = 0 Then Return 0
        ' The whole batch goes to the top in the order the caller gave, ahead of the messages
        ' already there.
        GetList(destination).InsertRange(0, moved)
        Save()
        Return moved.Count
    End Function

    ''' <summary>
    ''' Restores messages from Deleted back to their <see cref="AprsMessage.OriginalFolder"/>
    ''' and saves once. Messages without a recorded origin (pre-restore upgrade) are left in
    ''' Deleted. Returns the count restored.
    ''' </summary>
    Public Shared Function RestoreMessages(messages As IEnumerable(Of AprsMessage)) As Integer
        Dim count = 0
        Dim restored = False
        ' The input is copied first, so a caller may pass the Deleted list itself without changing
        ' a list while it is being enumerated.
        For Each msg In messages.ToList()
            If msg.Folder <> MessageFolder.Deleted Then Continue For
            Dim origin = msg.OriginalFolder
            ' A missing origin, or one that is Deleted, leaves the message where it is.
            If Not origin.HasValue OrElse origin.Value = MessageFolder.Deleted Then Continue For
            If Deleted.Remove(msg) Then
                AssignFolder(msg, origin.Value)
                GetList(origin.Value).Insert(0, msg)
                count += 1
                restored = True
            End If
        Next
        If restored Then Save()
        Return count
    End Function

    ''' <summary>
    ''' Permanently removes <paramref name="messages"/> from the Deleted folder and saves once.
    ''' Returns the count removed.
    ''' </summary>
    Public Shared Function DeletePermanently(messages As IEnumerable(Of AprsMessage)) As Integer
        Dim count = 0
        For Each msg In messages.ToList()
            If Deleted.Remove(msg) Then count += 1
        Next
        If count > 0 Then Save()
        Return count
    End Function

    ''' <summary>
    ''' Sets the message's Folder and keeps OriginalFolder in sync: when the message lands in
    ''' Deleted its previous folder is recorded as OriginalFolder; for any other destination
    ''' OriginalFolder is cleared (back to "unknown").
    ''' </summary>
    Private Shared Sub AssignFolder(msg As AprsMessage, destination As MessageFolder)
        If destination = MessageFolder.Deleted Then
            ' A message already in Deleted keeps the origin it recorded, instead of having it
            ' overwritten with Deleted.
            If msg.Folder <> MessageFolder.Deleted Then _
                msg.OriginalFolder = msg.Folder
        Else
            msg.OriginalFolder = Nothing
        End If
        msg.Folder = destination
    End Sub

    ''' <summary>Permanently removes all messages from the Deleted folder.</summary>
    Public Shared Sub EmptyDeleted()
        Deleted.Clear()
        Save()
    End Sub

    ''' <summary>
    ''' Moves every message currently in <paramref name="folder"/> to Deleted
    ''' (recording each one's origin) and saves once. No-op for the Deleted folder,
    ''' which has its own Delete All action.
    ''' </summary>
    Public Shared Sub MoveAllToDeleted(folder As MessageFolder)
        ' This guard also stops the Deleted list from being inserted into itself and then cleared.
        If folder = MessageFolder.Deleted Then Return
        Dim list = GetList(folder)
        If list.Count = 0 Then Return
        For Each msg In list
            AssignFolder(msg, MessageFolder.Deleted)
        Next
        ' InsertRange copies the entries, so clearing the source list afterwards does not empty
        ' Deleted.
        Deleted.InsertRange(0, list)
        list.Clear()
        Save()
    End Sub

    ''' <summary>
    ''' Inserts or updates a bulletin keyed by (FromCall, ToCall, MsgNumber).
    ''' If the body is unchanged the timestamp is refreshed (keep-alive) without
    ''' firing the unread flag. If the body changed the message is treated as
    ''' a new arrival: body and timestamp replaced, IsRead reset to False.
    ''' </summary>
    Public Shared Sub UpsertBulletin(msg As AprsMessage)
        ' Keys are trimmed, upper-cased and treat Ø as 0, so "nØcall " and "N0CALL" name the same
        ' sender. MsgNumber is only trimmed, so its case still matters.
        Dim key_from = msg.FromCall.Trim().Replace("Ø", "0").ToUpper()
        Dim key_to = msg.ToCall.Trim().Replace("Ø", "0").ToUpper()
        Dim key_num = msg.MsgNumber.Trim()

        Dim existing = Bulletins.FirstOrDefault(Function(m)
                                                    Return m.FromCall.Trim().Replace("Ø", "0").ToUpper() = key_from AndAlso
                                                           m.ToCall.Trim().Replace("Ø", "0").ToUpper() = key_to AndAlso
                                                           m.MsgNumber.Trim() = key_num
                                                End Function)
        If existing Is Nothing Then
            msg.Folder = MessageFolder.Bulletins
            ' FirstSeen is set only when a bulletin is first stored. Later keep-alives and body
            ' changes move Timestamp but leave FirstSeen at the first arrival.
            msg.FirstSeen = msg.Timestamp
            Bulletins.Insert(0, msg)
        ElseIf existing.Body = msg.Body Then
            existing.Timestamp = msg.Timestamp  ' keep-alive; don't flag as unread
        Else
            existing.Body = msg.Body
            existing.Timestamp = msg.Timestamp
            existing.IsRead = False
        End If
        Save()
    End Sub

    ''' <summary>
    ''' Removes bulletins whose Timestamp is older than 48 hours.
    ''' Returns True if any were removed (caller should refresh the UI).
    ''' </summary>
    Public Shared Function ExpireStaleBulletins() As Boolean
        ' The cutoff uses local time, so Timestamp is compared as a local value.
        Dim cutoff = DateTime.Now.AddHours(-BulletinExpiryHours)
        ' Expiry goes by Timestamp, which every repeat of a bulletin refreshes, so a bulletin
        ' still being heard never expires. With a cutoff of now minus 48 hours, a bulletin last
        ' heard 49 hours ago is removed and one heard 47 hours ago stays.
        Dim removed = Bulletins.RemoveAll(Function(m) m.Timestamp < cutoff)
        If removed > 0 Then Save()
        Return removed > 0
    End Function

    ''' <summary>Marks a single message as read and saves.</summary>
    Public Shared Sub MarkRead(msg As AprsMessage)
        If Not msg.IsRead Then
            msg.IsRead = True
            Save()
        End If
    End Sub

    ''' <summary>Marks a single message as unread and saves.</summary>
    Public Shared Sub MarkUnread(msg As AprsMessage)
        If msg.IsRead Then
            msg.IsRead = False
            Save()
        End If
    End Sub

    ''' <summary>Returns the live list for <paramref name="folder"/>.</summary>
    Public Shared Function GetList(folder As MessageFolder) As List(Of AprsMessage)
        Select Case folder
            Case MessageFolder.Inbox    : Return Inbox
            Case MessageFolder.Sent     : Return Sent
            Case MessageFolder.Drafts   : Return Drafts
            Case MessageFolder.Deleted  : Return Deleted
            Case MessageFolder.Bulletins: Return Bulletins
            ' Any folder value not listed here maps to the Inbox list.
            Case Else                   : Return Inbox
        End Select
    End Function

    ''' <summary>Number of unread messages in <paramref name="folder"/>.</summary>
    Public Shared Function UnreadCount(folder As MessageFolder) As Integer
        Return GetList(folder).Where(Function(m) Not m.IsRead).Count()
    End Function

    ' ── Ack / Reject / Timeout ────────────────────────────────────────────────

    ''' <summary>Matches a sent message by MsgNumber + ToCall (Ø/0-safe). Nothing if not found.</summary>
    Private Shared Function FindSentMessage(msgNumber As String, remoteCall As String) As AprsMessage
        Dim n = msgNumber.Trim().Replace("Ø", "0").ToUpper()
        Dim r = remoteCall.Trim().Replace("Ø", "0").ToUpper()
        Return Sent.FirstOrDefault(Function(m)
                                       Return m.MsgNumber.Trim().Replace("Ø", "0").ToUpper() = n AndAlso
                                              m.ToCall.Trim().Replace("Ø", "0").ToUpper() = r
                                   End Function)
    End Function

    ''' <summary>Marks <paramref name="msgNumber"/> to <paramref name="remoteCall"/> as acknowledged.</summary>
    Public Shared Function AcknowledgeMessage(msgNumber As String, remoteCall As String) As Boolean
        Dim m = FindSentMessage(msgNumber, remoteCall)
        If m Is Nothing Then Return False
        ' A repeated ack still returns True but saves only the first time.
        If Not m.IsAcknowledged Then
            m.IsAcknowledged = True
            Save()
        End If
        Return True
    End Function

    ''' <summary>Marks <paramref name="msgNumber"/> to <paramref name="remoteCall"/> as rejected.</summary>
    Public Shared Function RejectMessage(msgNumber As String, remoteCall As String) As Boolean
        Dim m = FindSentMessage(msgNumber, remoteCall)
        If m Is Nothing Then Return False
        If Not m.IsRejected Then
            m.IsRejected = True
            Save()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Startup recovery: messages that were pending when the app last closed will
    ''' never receive an ack — mark them all timed out in a single save.
    ''' </summary>
    Public Shared Sub TimeoutPendingOnStartup()
        Dim changed = False
        For Each m In Sent
            ' Messages with no MsgNumber never expect an ack, so they are left alone.
            If m.MsgNumber <> "" AndAlso Not m.IsAcknowledged AndAlso
               Not m.IsRejected AndAlso Not m.IsTimedOut Then
                m.IsTimedOut = True
                changed = True
            End If
        Next
        If changed Then Save()
    End Sub

    ''' <summary>Marks <paramref name="msgNumber"/> timed out (ack window elapsed).</summary>
    Public Shared Sub TimeoutMessage(msgNumber As String)
        Dim n = msgNumber.Trim().Replace("Ø", "0").ToUpper()
        ' The match goes by number alone, whatever the recipient. Messages are added to Sent with
        ' Insert(0, ...), so the first match is usually the most recently added one.
        Dim m = Sent.FirstOrDefault(Function(s) s.MsgNumber.Trim().Replace("Ø", "0").ToUpper() = n)
        If m IsNot Nothing AndAlso Not m.IsTimedOut Then
            m.IsTimedOut = True
            Save()
        End If
    End Sub
End Class
