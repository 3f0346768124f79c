''' <summary>
''' The conversation with one station in the Thread layout: the messages both ways as chat bubbles
''' (a MessageThreadView) over a one-line input with its "Send via" row. Main keeps one window per
''' callsign in _messageThreads. It follows MessageStore.Changed, so acks, retries and new
''' messages show while it is open.
''' </summary>
Public Class MessageThreadForm

    Private ReadOnly _callsign As String

    Public Sub New(callsign As String)
        InitializeComponent()
        _callsign = callsign.Trim().ToUpperInvariant()
        ' Only the title shows Ø in place of 0, as in ComposeMessage.
        Text = "Messages with " & _callsign.Replace("0", "Ø")
        ThreadView.EmptyText = "No messages with " & _callsign & " yet." & Environment.NewLine & "Type one below and press Enter."
        AddHandler MessageStore.Changed, AddressOf Store_Changed
    End Sub

    ''' <summary>
    ''' The messages received from callsign and sent to it, oldest first. Ø and 0 count as the same
    ''' character, and case does not matter.
    ''' </summary>
    Friend Shared Function GetConversation(callsign As String) As List(Of AprsMessage)
        Dim peer As String = NormalizeCallsign(callsign)
        Return MessageStore.Inbox.Where(Function(m) NormalizeCallsign(m.FromCall) = peer).
            Concat(MessageStore.Sent.Where(Function(m) NormalizeCallsign(m.ToCall) = peer)).
            OrderBy(Function(m) m.Timestamp).ToList()
    End Function

    Private Shared Function NormalizeCallsign(callsign As String) As String
        Return If(callsign, String.Empty).Trim().Replace("Ø", "0").ToUpperInvariant()
    End Function

    Private Sub MessageThreadForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' One placement is kept for every conversation window; a size of 0 means none was saved.
        If Not My.Settings.messageThreadWindowSize.IsEmpty Then
            TryRestoreWindowPlacement(Me, My.Settings.messageThreadWindowLocation, My.Settings.messageThreadWindowSize)
        End If
        CountLabel.Text = Main.GetBytesLeftText(String.Empty)
        RefreshDestinations()
        RefreshThread()
        DestinationTimer.Start()
        ActiveControl = MessageTextBox
    End Sub

    Private Sub MessageThreadForm_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        RefreshThread()
    End Sub

    Private Sub MessageThreadForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If WindowState = FormWindowState.Normal Then
            My.Settings.messageThreadWindowLocation = Location
            My.Settings.messageThreadWindowSize = Size
        End If
    End Sub

    Private Sub MessageThreadForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' MessageStore.Changed is Shared, so the handler would keep a closed window alive.
        RemoveHandler MessageStore.Changed, AddressOf Store_Changed
        DestinationTimer.Stop()
    End Sub

    ' MessageStore saves from the thread that changed it.
    Private Sub Store_Changed(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf RefreshThread))
        Else
            RefreshThread()
        End If
    End Sub

    ' Shows the conversation; what arrives while the window is active counts as read.
    Private Sub RefreshThread()
        Try
            Dim messages As List(Of AprsMessage) = GetConversation(_callsign)
            ThreadView.SetMessages(messages)
            If ActiveForm IsNot Me Then Return
            Dim unread As List(Of AprsMessage) = messages.Where(Function(m) m.Folder = MessageFolder.Inbox AndAlso Not m.IsRead).ToList()
            If unread.Count = 0 Then Return
            MessageStore.MarkAllRead(unread)
            Main.UpdateMsgStatusLabel()
            MessagingForm.OnStoreChanged(MessageFolder.Inbox)
        Catch ex As Exception
            Log("!!MessageThreadForm.RefreshThread: " & ex.Message)
        End Try
    End Sub

    Private Sub RefreshDestinations()
        Try
            ' A reply goes back the way the last message from the station came in.
            Dim lastIncoming As AprsMessage = GetConversation(_callsign).LastOrDefault(Function(m) m.Folder = MessageFolder.Inbox)
            SendButton.Enabled = Main.RefreshSendVia(SendVia, _callsign, lastIncoming)
        Catch ex As Exception
            Log("!!MessageThreadForm.RefreshDestinations: " & ex.Message)
        End Try
    End Sub

    Private Sub DestinationTimer_Tick(sender As Object, e As EventArgs) Handles DestinationTimer.Tick
        RefreshDestinations()
    End Sub

    Private Sub MessageTextBox_TextChanged(sender As Object, e As EventArgs) Handles MessageTextBox.TextChanged
        ErrorLabel.Visible = False
        ' Setting Text runs this again with text that fits.
        If Main.GetMessageByteCount(MessageTextBox.Text) > Main.MaximumMessageBytes Then
            Dim caret As Integer = MessageTextBox.SelectionStart
            MessageTextBox.Text = Main.TrimToByteLimit(MessageTextBox.Text, Main.MaximumMessageBytes)
            MessageTextBox.SelectionStart = Math.Min(caret, MessageTextBox.TextLength)
        End If
        CountLabel.Text = Main.GetBytesLeftText(MessageTextBox.Text)
    End Sub

    Private Sub MessageTextBox_KeyDown(sender As Object, e As KeyEventArgs) Handles MessageTextBox.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            SendCurrentText()
        End If
    End Sub

    Private Sub SendButton_Click(sender As Object, e As EventArgs) Handles SendButton.Click
        SendCurrentText()
    End Sub

    Private Sub SendButton_EnabledChanged(sender As Object, e As EventArgs) Handles SendButton.EnabledChanged
        ' A flat button keeps its colour when disabled, so the colour tells the state.
        SendButton.BackColor = If(SendButton.Enabled, Color.FromArgb(0, 122, 204), Color.FromArgb(160, 170, 182))
    End Sub

    Private Sub SendCurrentText()
        Try
            Dim text As String = MessageTextBox.Text.Trim()
            If text = String.Empty Then Return
            Dim destination As BeaconDestination? = SendVia.SelectedDestination
            If Not destination.HasValue Then
                ErrorLabel.Text = "No connection can send messages right now."
                ErrorLabel.Visible = True
                Return
            End If
            If Not BlocklistActions.ConfirmSendTo(Me, _callsign) Then Return
            Main.SendNewMessage(_callsign, text, Main._messageNumber.ToString, destination.Value)
            MessageTextBox.Clear()
            MessageTextBox.Focus()
        Catch ex As Exception
            Log("!!MessageThreadForm.SendCurrentText: " & ex.Message)
        End Try
    End Sub

    Private Sub ThreadView_ResendRequested(sender As Object, message As AprsMessage) Handles ThreadView.ResendRequested
        Main.ResendMessage(message)
    End Sub

    Private Sub ThreadView_IncomingRightClicked(sender As Object, message As AprsMessage, location As Point) Handles ThreadView.IncomingRightClicked
        Dim blockable As List(Of String) = BlocklistActions.GetBlockableCallsigns({message.FromCall})
        If blockable.Count = 0 Then Return
        BlockMenuItem.Text = "Block " & blockable(0) & "..."
        BlockMenuItem.Tag = blockable(0)
        BlockMenu.Show(ThreadView, location)
    End Sub

    Private Sub BlockMenuItem_Click(sender As Object, e As EventArgs) Handles BlockMenuItem.Click
        BlocklistActions.BlocklistSenders(Me, {CStr(BlockMenuItem.Tag)})
    End Sub

End Class
