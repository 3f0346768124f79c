''' <summary>
''' The Messages window: the MessageStore folders on the left, the messages of the chosen folder
''' top right and the reading pane (a MessageThreadView) below them. Main uses its default
''' instance for the whole session, so closing the window only hides it.
''' </summary>
Public Class MessagingForm

    ' The folders in the order the folder list shows them.
    Private Shared ReadOnly FolderOrder As MessageFolder() = {MessageFolder.Inbox, MessageFolder.Sent, MessageFolder.Drafts,
                                                            MessageFolder.Bulletins, MessageFolder.Ansrvr, MessageFolder.Deleted}
    Private Shared ReadOnly FolderNames As String() = {"Inbox", "Sent", "Drafts", "Bulletins", "ANSRVR", "Deleted"}
    Private Shared ReadOnly UnreadFont As New Font("Segoe UI", 9.0!, FontStyle.Bold)

    ''' <summary>
    ''' The window whose handle exists. The Shared members refresh it and never create one, since
    ''' they can run on a reader thread.
    ''' </summary>
    Private Shared _openForm As MessagingForm

    ' Set while the list is refilled, so the selection it restores does not count as reading.
    Private _isFillingList As Boolean

    ''' <summary>
    ''' Refreshes the window, if it is open, after MessageStore changed the given folder. Safe to
    ''' call from any thread.
    ''' </summary>
    Public Shared Sub OnStoreChanged(folder As MessageFolder)
        Dim form As MessagingForm = _openForm
        If form Is Nothing OrElse form.IsDisposed OrElse Not form.IsHandleCreated Then Return
        Try
            If form.InvokeRequired Then
                form.BeginInvoke(New Action(Sub() form.ShowStoreChange(folder)))
            Else
                form.ShowStoreChange(folder)
            End If
        Catch ex As Exception
            Log("!!MessagingForm.OnStoreChanged: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' How a message travelled, for the meta line of a bubble: "APRS-IS", or "RF" with the TNC
    ''' named when two are in use ("RF · TNC 2").
    ''' </summary>
    Public Shared Function GetViaText(msg As AprsMessage) As String
        If msg.Via = MessageVia.AprsIs Then Return "APRS-IS"
        Return If(TncSettings.IsDualTncInUse, "RF · TNC " & msg.TncPort, "RF")
    End Function

    ''' <summary>
    ''' Stores the splitter positions and the reading-pane choice; Main saves the settings.
    ''' </summary>
    Public Sub SaveLayoutSettings()
        Try
            My.Settings.messagingScOuterDistance = OuterSplit.SplitterDistance
            ' A hidden reading pane keeps the inner distance it had when it was last shown.
            If Not InnerSplit.Panel2Collapsed Then My.Settings.messagingScInnerDistance = InnerSplit.SplitterDistance
            My.Settings.messagingReadingPane = Not InnerSplit.Panel2Collapsed
        Catch ex As Exception
            Log("!!MessagingForm.SaveLayoutSettings: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the folders again after the block list moved messages to Deleted.
    ''' </summary>
    Public Sub RefreshAfterBlocklist()
        If Not IsHandleCreated Then Return
        UpdateFolderCounts()
        ShowFolder()
    End Sub

    Private Sub MessagingForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Size = My.Settings.messagingWindowSize
        Location = My.Settings.messagingWindowLocation

        For i As Integer = 0 To FolderOrder.Length - 1
            FolderTree.Nodes.Add(New TreeNode(FolderNames(i)) With {.Tag = FolderOrder(i)})
        Next
        ReadingPane.EmptyText = "Select a message to read it."
        ReadingPaneButton.Checked = My.Settings.messagingReadingPane
        InnerSplit.Panel2Collapsed = Not My.Settings.messagingReadingPane
        Try
            OuterSplit.SplitterDistance = My.Settings.messagingScOuterDistance
            InnerSplit.SplitterDistance = My.Settings.messagingScInnerDistance
        Catch ex As Exception
            ' A distance saved for a larger window does not fit; the designer's distance stays.
            Log("MessagingForm_Load: " & ex.Message)
        End Try
        UpdateFolderCounts()
        FolderTree.SelectedNode = FolderTree.Nodes(0)
    End Sub

    Private Sub MessagingForm_HandleCreated(sender As Object, e As EventArgs) Handles Me.HandleCreated
        _openForm = Me
    End Sub

    Private Sub MessagingForm_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        If _openForm Is Me Then _openForm = Nothing
    End Sub

    Private Sub MessagingForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Main keeps using this instance, so the operator's close only hides it.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
    End Sub

    Private Sub ShowStoreChange(folder As MessageFolder)
        UpdateFolderCounts()
        ' The reading pane may show a conversation that spans Inbox and Sent, so it is redrawn too.
        If folder = CurrentFolder Then ShowFolder() Else ShowSelected()
    End Sub

    Private ReadOnly Property CurrentFolder As MessageFolder
        Get
            If FolderTree.SelectedNode Is Nothing Then Return MessageFolder.Inbox
            Return CType(FolderTree.SelectedNode.Tag, MessageFolder)
        End Get
    End Property

    Private Function SelectedMessages() As List(Of AprsMessage)
        Return MessageList.SelectedItems.Cast(Of ListViewItem)().Select(Function(item) CType(item.Tag, AprsMessage)).ToList()
    End Function

    ' A message this station wrote: in Sent or Drafts, or deleted from there.
    Private Shared Function IsOutgoing(msg As AprsMessage) As Boolean
        Dim folder As MessageFolder = If(msg.Folder = MessageFolder.Deleted AndAlso msg.OriginalFolder.HasValue, msg.OriginalFolder.Value, msg.Folder)
        Return folder = MessageFolder.Sent OrElse folder = MessageFolder.Drafts
    End Function

    ' The station at the other end of the message.
    Private Shared Function GetPeer(msg As AprsMessage) As String
        Return If(IsOutgoing(msg), msg.ToCall, msg.FromCall)
    End Function

    Private Shared Function GetStatusText(msg As AprsMessage) As String
        If Not IsOutgoing(msg) OrElse msg.MsgNumber = String.Empty Then Return String.Empty
        If msg.IsAcknowledged Then Return "Delivered"
        If msg.IsRejected Then Return "Rejected"
        If msg.IsTimedOut Then Return "Not delivered"
        Return "Waiting for ACK"
    End Function

    Private Sub UpdateFolderCounts()
        For Each node As TreeNode In FolderTree.Nodes
            Dim folder As MessageFolder = CType(node.Tag, MessageFolder)
            Dim unread As Integer = MessageStore.UnreadCount(folder)
            Dim text As String = FolderNames(Array.IndexOf(FolderOrder, folder)) & If(unread > 0, " (" & unread & ")", String.Empty)
            If node.Text <> text Then node.Text = text
        Next
    End Sub

    ' Refills the message list from the chosen folder, keeping the selected messages selected.
    Private Sub ShowFolder()
        Dim folder As MessageFolder = CurrentFolder
        Dim selectedIds As New HashSet(Of Guid)(SelectedMessages().Select(Function(m) m.Id))
        PeerColumn.Text = If(folder = MessageFolder.Sent OrElse folder = MessageFolder.Drafts, "To", If(folder = MessageFolder.Deleted, "From / To", "From"))
        _isFillingList = True
        MessageList.BeginUpdate()
        Try
            MessageList.Items.Clear()
            For Each msg In MessageStore.GetList(folder).ToList()
                Dim item As New ListViewItem(GetPeer(msg)) With {.Tag = msg}
                item.SubItems.Add(msg.Body)
                item.SubItems.Add(msg.Timestamp.ToString("g"))
                item.SubItems.Add(GetStatusText(msg))
                If Not msg.IsRead Then item.Font = UnreadFont
                MessageList.Items.Add(item)
                item.Selected = selectedIds.Contains(msg.Id)
            Next
        Finally
            MessageList.EndUpdate()
            _isFillingList = False
        End Try
        EmptyDeletedButton.Enabled = MessageStore.Deleted.Count > 0
        DeleteAllButton.Enabled = folder <> MessageFolder.Deleted AndAlso MessageList.Items.Count > 0
        ShowSelected()
    End Sub

    ' Shows the selection in the reading pane and enables the actions that apply to it.
    Private Sub ShowSelected()
        Dim folder As MessageFolder = CurrentFolder
        Dim selected As List(Of AprsMessage) = SelectedMessages()
        Dim isSent As Boolean = folder = MessageFolder.Sent

        ReplyButton.Enabled = selected.Count = 1 AndAlso folder <> MessageFolder.Drafts AndAlso GetPeer(selected(0)) <> String.Empty
        EditDraftButton.Enabled = selected.Count = 1 AndAlso folder = MessageFolder.Drafts
        MarkReadButton.Enabled = selected.Any(Function(m) Not m.IsRead)
        MarkUnreadButton.Enabled = selected.Any(Function(m) m.IsRead AndAlso Not IsOutgoing(m))
        DeleteButton.Enabled = selected.Count > 0
        DeleteButton.Text = If(folder = MessageFolder.Deleted, "Delete Forever", "Delete")
        RestoreButton.Enabled = folder = MessageFolder.Deleted AndAlso selected.Any(Function(m) m.OriginalFolder.HasValue)
        ResendButton.Enabled = isSent AndAlso selected.Count > 0 AndAlso
                               selected.All(Function(m) m.MsgNumber <> String.Empty AndAlso Not m.IsAcknowledged)
        CancelRetryButton.Enabled = isSent AndAlso selected.Any(Function(m) Main.HasPendingRetry(m))

        If InnerSplit.Panel2Collapsed Then Return
        If selected.Count = 1 AndAlso (folder = MessageFolder.Inbox OrElse isSent) AndAlso
           Main.IsConversationAddressee(GetPeer(selected(0))) Then
            ' One message to or from a station is read within its conversation.
            ReadingPane.SetMessages(MessageThreadForm.GetConversation(GetPeer(selected(0))))
        Else
            ReadingPane.SetMessages(selected.OrderBy(Function(m) m.Timestamp).ToList())
        End If
    End Sub

    ' After an action: counts, list, and the unread label of the main window.
    Private Sub ShowActionResult()
        UpdateFolderCounts()
        ShowFolder()
        Main.UpdateMsgStatusLabel()
    End Sub

    Private Sub FolderTree_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles FolderTree.AfterSelect
        MessageList.SelectedItems.Clear()
        ShowFolder()
    End Sub

    Private Sub MessageList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles MessageList.SelectedIndexChanged
        If _isFillingList Then Return
        ' Choosing a message reads it.
        Dim unread As List(Of AprsMessage) = SelectedMessages().Where(Function(m) Not m.IsRead).ToList()
        If unread.Count > 0 Then
            MessageStore.MarkAllRead(unread)
            For Each item As ListViewItem In MessageList.SelectedItems
                item.Font = MessageList.Font
            Next
            UpdateFolderCounts()
            Main.UpdateMsgStatusLabel()
        End If
        ShowSelected()
    End Sub

    Private Sub MessageList_DoubleClick(sender As Object, e As EventArgs) Handles MessageList.DoubleClick
        If EditDraftButton.Enabled Then
            EditDraftButton.PerformClick()
        ElseIf ReplyButton.Enabled Then
            ReplyButton.PerformClick()
        End If
    End Sub

    Private Sub MessageList_KeyDown(sender As Object, e As KeyEventArgs) Handles MessageList.KeyDown
        If e.KeyCode = Keys.Delete AndAlso DeleteButton.Enabled Then DeleteButton.PerformClick()
    End Sub

    Private Sub NewButton_Click(sender As Object, e As EventArgs) Handles NewButton.Click
        Main.OpenMessageTo(String.Empty, Nothing)
    End Sub

    Private Sub ReplyButton_Click(sender As Object, e As EventArgs) Handles ReplyButton.Click
        Dim msg As AprsMessage = SelectedMessages().FirstOrDefault()
        If msg Is Nothing Then Return
        ' A reply to an incoming message goes back the way it came.
        Main.OpenMessageTo(GetPeer(msg), If(IsOutgoing(msg), Nothing, msg))
    End Sub

    Private Sub EditDraftButton_Click(sender As Object, e As EventArgs) Handles EditDraftButton.Click
        Dim draft As AprsMessage = SelectedMessages().FirstOrDefault()
        If draft Is Nothing Then Return
        ' The number is given when the draft is sent, so it gets the next one; a bulletin gets none.
        Dim action As String = If(draft.ToCall.StartsWith("BLN", StringComparison.OrdinalIgnoreCase), "WRITEBULLETIN", "WRITE")
        Main.EditMessage(draft.FromCall, draft.ToCall, draft.Body, Main._messageNumber.ToString, action, Nothing, draft)
    End Sub

    Private Sub MarkReadButton_Click(sender As Object, e As EventArgs) Handles MarkReadButton.Click
        MessageStore.MarkAllRead(SelectedMessages())
        ShowActionResult()
    End Sub

    Private Sub MarkUnreadButton_Click(sender As Object, e As EventArgs) Handles MarkUnreadButton.Click
        For Each msg In SelectedMessages()
            MessageStore.MarkUnread(msg)
        Next
        ShowActionResult()
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As EventArgs) Handles DeleteButton.Click
        Dim selected As List(Of AprsMessage) = SelectedMessages()
        If selected.Count = 0 Then Return
        If CurrentFolder = MessageFolder.Deleted Then
            If MessageBox.Show(Me, "Delete " & selected.Count & " message(s) for good? This cannot be undone.", "Delete Messages",
                               MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then Return
            MessageStore.DeletePermanently(selected)
        Else
            MessageStore.MoveMessages(selected, MessageFolder.Deleted)
        End If
        ShowActionResult()
    End Sub

    Private Sub DeleteAllButton_Click(sender As Object, e As EventArgs) Handles DeleteAllButton.Click
        Dim folder As MessageFolder = CurrentFolder
        If MessageBox.Show(Me, "Move every message of " & FolderNames(Array.IndexOf(FolderOrder, folder)) & " to Deleted?", "Delete All",
                           MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then Return
        MessageStore.MoveAllToDeleted(folder)
        ShowActionResult()
    End Sub

    Private Sub RestoreButton_Click(sender As Object, e As EventArgs) Handles RestoreButton.Click
        MessageStore.RestoreMessages(SelectedMessages())
        ShowActionResult()
    End Sub

    Private Sub EmptyDeletedButton_Click(sender As Object, e As EventArgs) Handles EmptyDeletedButton.Click
        If MessageBox.Show(Me, "Delete every message in Deleted for good? This cannot be undone.", "Empty Deleted",
                           MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) <> DialogResult.OK Then Return
        MessageStore.EmptyDeleted()
        ShowActionResult()
    End Sub

    Private Sub ResendButton_Click(sender As Object, e As EventArgs) Handles ResendButton.Click
        For Each msg In SelectedMessages()
            Main.ResendMessage(msg)
        Next
        ShowActionResult()
    End Sub

    Private Sub CancelRetryButton_Click(sender As Object, e As EventArgs) Handles CancelRetryButton.Click
        For Each msg In SelectedMessages().Where(Function(m) Main.HasPendingRetry(m))
            Main.CancelPendingRetry(msg)
            ' Without more tries the message will not be delivered; Resend can start again.
            msg.IsTimedOut = True
        Next
        MessageStore.Save()
        ShowActionResult()
    End Sub

    Private Sub ReadingPaneButton_CheckedChanged(sender As Object, e As EventArgs) Handles ReadingPaneButton.CheckedChanged
        InnerSplit.Panel2Collapsed = Not ReadingPaneButton.Checked
        My.Settings.messagingReadingPane = ReadingPaneButton.Checked
        ShowSelected()
    End Sub

    Private Sub ReadingPane_ResendRequested(sender As Object, message As AprsMessage) Handles ReadingPane.ResendRequested
        Main.ResendMessage(message)
        ShowActionResult()
    End Sub

    Private Sub ReadingPane_ReplyDirectRequested(sender As Object, message As AprsMessage) Handles ReadingPane.ReplyDirectRequested
        Main.OpenDirectReply(message)
    End Sub

    Private Sub ReadingPane_BlocklistRequested(sender As Object, message As AprsMessage) Handles ReadingPane.BlocklistRequested
        BlocklistActions.BlocklistSenders(Me, {message.FromCall})
    End Sub

End Class
