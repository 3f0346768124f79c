''' <summary>
''' The ANSRVR group-chat window: a Groups tab that joins, leaves, lists and looks up groups by
''' messages to ANSRVR, and one AnsrvrGroupChatPanel tab per group. It follows the AnsrvrService
''' events for the server's replies and MessageStore.Changed for new and sent messages. Main builds
''' it again after it was closed.
''' </summary>
Public Class AnsrvrGroupsForm

    ''' <summary>
    ''' Keyed by the normalized group name and compared without regard to case, so a name in any
    ''' case finds the same tab. Each panel is the only control on its TabPage, and AddGroupPage,
    ''' RemoveGroupPage and SelectedPanel all rely on that.
    ''' </summary>
    Private ReadOnly _panels As New Dictionary(Of String, AnsrvrGroupChatPanel)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Read after InitializeComponent, so it is the designer title. FlashIfInactive prefixes it
    ''' with a dot, and Activated puts it back.
    ''' </summary>
    Private ReadOnly _baseTitle As String
    ''' <summary>
    ''' The group being looked up or joined, so its chat opens once ANSRVR confirms the join.
    ''' </summary>
    Private _joiningGroup As String = String.Empty

    ''' <summary>
    ''' Each handler added here has a matching RemoveHandler in FormClosed. Tabs for member groups
    ''' are built before the list and the send-via choices are filled, and the timer then keeps
    ''' those choices current.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _baseTitle = Text
        TryRestoreWindowPlacement(Me, My.Settings.ansrvrGroupsWindowLocation, My.Settings.ansrvrGroupsWindowSize)
        AddHandler AnsrvrService.GroupChanged, AddressOf Service_GroupChanged
        AddHandler AnsrvrService.GroupListReceived, AddressOf Service_GroupListReceived
        AddHandler AnsrvrService.DuplicateSuppressed, AddressOf Service_DuplicateSuppressed
        AddHandler AnsrvrService.GroupDetailsReceived, AddressOf Service_GroupDetailsReceived
        AddHandler AnsrvrService.ProbeResolved, AddressOf Service_ProbeResolved
        AddHandler MessageStore.Changed, AddressOf Store_Changed
        ' Every group the station is in has its chat tab.
        For Each group In AnsrvrService.GetGroups().Where(Function(g) g.IsMember)
            AddGroupPage(group.Name)
        Next
        ' Filled after the tabs exist. RefreshDestinations fills GroupsSendVia as well as every
        ' panel's choice.
        RefreshGroupList()
        RefreshDestinations()
        DestinationTimer.Start()
    End Sub

    ''' <summary>
    ''' Shows the window; with a group name, its chat tab is added if missing and, with
    ''' isGroupsTabShown, brought forward. Without a name, isGroupsTabShown brings the Groups tab
    ''' forward.
    ''' </summary>
    Public Sub ShowGroup(groupName As String, isGroupsTabShown As Boolean)
        ' The window is restored from minimized before Show and BringToFront, so it actually comes
        ' up in front.
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Show()
        BringToFront()
        If groupName <> String.Empty Then
            ' AddGroupPage hands back the existing page when the group already has one, so calling
            ' this again never adds a second tab. With isGroupsTabShown False, the tab is added
            ' but is not selected.
            Dim page As TabPage = AddGroupPage(groupName)
            If isGroupsTabShown Then GroupTabs.SelectedTab = page
        ElseIf isGroupsTabShown Then
            GroupTabs.SelectedTab = GroupsPage
        End If
        Activate()
    End Sub

    ''' <summary>
    ''' Marks the title while the window is not the active one, until the operator comes back to it.
    ''' </summary>
    Public Sub FlashIfInactive()
        ' This can be called off the UI thread. BeginInvoke queues the same method on the window's
        ' thread and returns without waiting.
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf FlashIfInactive))
            Return
        End If
        ' ActiveForm is the application's active form, so the dot appears only while another
        ' window or program has focus. Activated removes it.
        If ActiveForm IsNot Me Then Text = "● " & _baseTitle
    End Sub

    Public Sub SaveWindowPlacement()
        ' A minimized or maximized window keeps the last normal placement.
        If WindowState <> FormWindowState.Normal Then Return
        My.Settings.ansrvrGroupsWindowLocation = Location
        My.Settings.ansrvrGroupsWindowSize = Size
    End Sub

    Private Sub AnsrvrGroupsForm_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Coming back to the window both clears the title mark and counts the chat in front as
        ' read.
        Text = _baseTitle
        ReadSelectedGroup()
    End Sub

    Private Sub AnsrvrGroupsForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Runs before FormClosed, while Location and Size still describe the open window.
        SaveWindowPlacement()
    End Sub

    Private Sub AnsrvrGroupsForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The events are Shared, so their handlers would keep a closed window alive.
        RemoveHandler AnsrvrService.GroupChanged, AddressOf Service_GroupChanged
        RemoveHandler AnsrvrService.GroupListReceived, AddressOf Service_GroupListReceived
        RemoveHandler AnsrvrService.DuplicateSuppressed, AddressOf Service_DuplicateSuppressed
        RemoveHandler AnsrvrService.GroupDetailsReceived, AddressOf Service_GroupDetailsReceived
        RemoveHandler AnsrvrService.ProbeResolved, AddressOf Service_ProbeResolved
        RemoveHandler MessageStore.Changed, AddressOf Store_Changed
        DestinationTimer.Stop()
        ' A join lookup is still waiting only while _joiningGroup is set. In that case it is
        ' cancelled, because no window is left to answer its reply.
        If _joiningGroup <> String.Empty Then AnsrvrService.CancelProbe()
    End Sub

#Region "Group tabs"

    Private Function AddGroupPage(groupName As String) As TabPage
        ' The normalized name is used everywhere: as the dictionary key, the tab text and the
        ' panel's GroupName.
        Dim name As String = AnsrvrProtocol.NormalizeGroupName(groupName)
        Dim panel As AnsrvrGroupChatPanel = Nothing
        ' The parent was set to the page by page.Controls.Add below.
        If _panels.TryGetValue(name, panel) Then Return CType(panel.Parent, TabPage)

        panel = New AnsrvrGroupChatPanel(name)
        AddHandler panel.SendRequested, AddressOf Panel_SendRequested
        AddHandler panel.MuteChanged, AddressOf Panel_MuteChanged
        AddHandler panel.ResendRequested, AddressOf Panel_ResendRequested
        Dim page As New TabPage(name)
        page.Controls.Add(panel)
        GroupTabs.TabPages.Add(page)
        ' The panel is registered once it sits on its page. UpdateTabText comes last because it
        ' writes to panel.Parent.Text.
        _panels(name) = panel
        panel.UpdateHeader(AnsrvrService.GetGroup(name))
        panel.RefreshMessages()
        RefreshPanelDestinations(panel)
        UpdateTabText(panel)
        Return page
    End Function

    Private Sub RemoveGroupPage(panel As AnsrvrGroupChatPanel)
        ' GroupName is the normalized name the panel was built with, so it matches the key added
        ' in AddGroupPage.
        _panels.Remove(panel.GroupName)
        Dim page As TabPage = CType(panel.Parent, TabPage)
        GroupTabs.TabPages.Remove(page)
        ' Removing a page from TabPages does not dispose it. Dispose frees the page and the panel
        ' it holds.
        page.Dispose()
    End Sub

    Private Function SelectedPanel() As AnsrvrGroupChatPanel
        ' On the Groups tab the first control is not a chat panel. TryCast then yields Nothing, so
        ' ReadSelectedGroup does nothing there.
        If GroupTabs.SelectedTab Is Nothing OrElse GroupTabs.SelectedTab.Controls.Count = 0 Then Return Nothing
        Return TryCast(GroupTabs.SelectedTab.Controls(0), AnsrvrGroupChatPanel)
    End Function

    ' The chat in front is read while the window is active.
    Private Sub ReadSelectedGroup()
        Dim panel As AnsrvrGroupChatPanel = SelectedPanel()
        ' Nothing is marked read while another window is active. Messages that arrive then stay
        ' unread and show in the tab text.
        If panel Is Nothing OrElse ActiveForm IsNot Me Then Return
        panel.MarkRead()
        UpdateTabText(panel)
        panel.FocusInput()
    End Sub

    Private Sub UpdateTabText(panel As AnsrvrGroupChatPanel)
        Dim unread As Integer = panel.GetUnreadCount()
        ' For example, group ABC with 3 unread messages gets the tab text "ABC (3)", and with none
        ' it gets just "ABC".
        Dim text As String = panel.GroupName & If(unread > 0, " (" & unread & ")", String.Empty)
        ' Store_Changed calls this for every panel, so the text is written only when it differs.
        If panel.Parent.Text <> text Then panel.Parent.Text = text
    End Sub

    Private Sub GroupTabs_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GroupTabs.SelectedIndexChanged
        ReadSelectedGroup()
    End Sub

    Private Sub Panel_SendRequested(sender As Object, e As AnsrvrGroupChatPanel.SendRequestedEventArgs)
        Dim panel As AnsrvrGroupChatPanel = CType(sender, AnsrvrGroupChatPanel)
        ' Membership is checked at send time. The reason goes back to the panel through
        ' e.ErrorText, and nothing is sent.
        If Not AnsrvrService.IsMemberOf(panel.GroupName) Then
            e.ErrorText = "Join " & panel.GroupName & " before sending to it."
            Return
        End If
        ' The nullable destination has no value when the panel's send-via list holds no connection
        ' that can send.
        Dim destination As BeaconDestination? = panel.SendVia.SelectedDestination
        If Not destination.HasValue Then
            e.ErrorText = "No connection can send messages right now."
            Return
        End If
        ' The chat text travels inside a command addressed to ANSRVR, not directly to the group.
        Main.SendNewMessage(AnsrvrProtocol.ServerCallsign, AnsrvrProtocol.BuildSendCommand(panel.GroupName, e.Text),
                            Main._messageNumber.ToString, destination.Value)
    End Sub

    Private Sub Panel_MuteChanged(sender As Object, isMuted As Boolean)
        AnsrvrService.SetMuted(CType(sender, AnsrvrGroupChatPanel).GroupName, isMuted)
    End Sub

    Private Sub Panel_ResendRequested(sender As Object, message As AprsMessage)
        Main.ResendMessage(message)
    End Sub

#End Region

#Region "Groups tab"

    ' The group the Groups tab acts on: the one typed or picked in the list.
    Private ReadOnly Property ChosenGroup As String
        Get
            ' Typed text is normalized, so the validity check, the membership check and the
            ' commands all see the same form of the name.
            Return AnsrvrProtocol.NormalizeGroupName(GroupNameBox.Text)
        End Get
    End Property

    Private Sub RefreshGroupList()
        ' The chosen name is read before the list is cleared, so the matching row can be selected
        ' again. Selecting a row writes that same name back into GroupNameBox.
        Dim chosen As String = ChosenGroup
        GroupList.BeginUpdate()
        Try
            GroupList.Items.Clear()
            For Each group In AnsrvrService.GetGroups()
                Dim item As New ListViewItem(group.Name)
                ' A count of zero is shown as a blank cell rather than 0.
                item.SubItems.Add(If(group.MemberCount > 0, group.MemberCount.ToString(), String.Empty))
                ' Owner wins over Member, and a muted group adds a suffix: a muted group the
                ' station has joined reads "Member, muted".
                Dim role As String = If(group.IsOwner, "Owner", If(group.IsMember, "Member", "Not joined"))
                item.SubItems.Add(role & If(group.IsMuted, ", muted", String.Empty))
                item.SubItems.Add(group.Description)
                GroupList.Items.Add(item)
                item.Selected = group.Name = chosen
            Next
        Finally
            GroupList.EndUpdate()
        End Try
    End Sub

    Private Sub GroupList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles GroupList.SelectedIndexChanged
        ' Copying the row's name into the box is what makes it the group that ChosenGroup returns.
        If GroupList.SelectedItems.Count > 0 Then GroupNameBox.Text = GroupList.SelectedItems(0).Text
    End Sub

    Private Sub GroupList_DoubleClick(sender As Object, e As EventArgs) Handles GroupList.DoubleClick
        If ChosenGroup <> String.Empty Then ShowGroup(ChosenGroup, True)
    End Sub

    ' Sends a command to ANSRVR on the connection chosen below the list; False when none can send.
    Private Function SendCommand(body As String) As Boolean
        ' GroupsSendVia is refilled by RefreshDestinations on every timer tick.
        Dim destination As BeaconDestination? = GroupsSendVia.SelectedDestination
        If Not destination.HasValue Then
            StatusLabel.Text = "No connection can send messages right now."
            Return False
        End If
        Main.SendNewMessage(AnsrvrProtocol.ServerCallsign, body, Main._messageNumber.ToString, destination.Value)
        Return True
    End Function

    ' A command needs a valid group name; the status line says so when it has none.
    Private Function IsChosenGroupValid() As Boolean
        If AnsrvrProtocol.IsValidGroupName(ChosenGroup) Then Return True
        StatusLabel.Text = "A group name has only letters, digits and dashes."
        Return False
    End Function

    Private Sub JoinButton_Click(sender As Object, e As EventArgs) Handles JoinButton.Click
        If Not IsChosenGroupValid() Then Return
        Dim name As String = ChosenGroup
        ' A group that is already joined only has its chat brought forward, and no command is
        ' sent.
        If AnsrvrService.IsMemberOf(name) Then
            ShowGroup(name, True)
            Return
        End If
        ' Joining a group that does not exist creates it, so ANSRVR is first asked about it; the
        ' probe resolves on its reply.
        AnsrvrService.CancelProbe()
        ' Set before the info command goes out, so Service_ProbeResolved can tell that the reply
        ' belongs to this join.
        _joiningGroup = name
        AnsrvrService.BeginProbe(name)
        If SendCommand(AnsrvrProtocol.BuildInfoCommand(name)) Then
            StatusLabel.Text = "Looking up " & name & " on ANSRVR..."
        Else
            ' When nothing can send, the probe and the waiting name are undone, so a later reply
            ' does not bring up the join prompt.
            AnsrvrService.CancelProbe()
            _joiningGroup = String.Empty
        End If
    End Sub

    Private Sub LeaveButton_Click(sender As Object, e As EventArgs) Handles LeaveButton.Click
        If Not IsChosenGroupValid() Then Return
        Dim name As String = ChosenGroup
        ' Choosing Cancel or closing the box returns without sending anything.
        If MessageBox.Show(Me, "Leave " & name & "? Its messages will no longer reach you.", "Leave Group",
                           MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then Return
        ' The chat tab is not removed here. It goes when GroupChanged reports that the station is
        ' no longer a member.
        If SendCommand(AnsrvrProtocol.BuildLeaveCommand(name)) Then StatusLabel.Text = "Leaving " & name & "..."
    End Sub

    Private Sub OpenButton_Click(sender As Object, e As EventArgs) Handles OpenButton.Click
        If IsChosenGroupValid() Then ShowGroup(ChosenGroup, True)
    End Sub

    Private Sub InfoButton_Click(sender As Object, e As EventArgs) Handles InfoButton.Click
        If Not IsChosenGroupValid() Then Return
        Dim name As String = ChosenGroup
        ' The reply's description and owner lines are filed under this group.
        AnsrvrService.NoteInfoRequested(name)
        If SendCommand(AnsrvrProtocol.BuildInfoCommand(name)) Then StatusLabel.Text = "Asking ANSRVR about " & name & "..."
    End Sub

    Private Sub ListButton_Click(sender As Object, e As EventArgs) Handles ListButton.Click
        ' The server's answer arrives as GroupListReceived.
        If SendCommand(AnsrvrProtocol.BuildListCommand()) Then StatusLabel.Text = "Asking ANSRVR for your groups..."
    End Sub

#End Region

#Region "Service and store events"

    ' The service and the store raise their events on the thread that changed them.
    Private Sub RunOnWindow(action As Action)
        ' Events after the window is disposed, or before its handle exists, are dropped, because
        ' BeginInvoke needs a handle.
        If IsDisposed OrElse Not IsHandleCreated Then Return
        ' BeginInvoke queues the action without waiting, so the thread that raised the event is
        ' not held up by the UI.
        If InvokeRequired Then BeginInvoke(action) Else action()
    End Sub

    Private Sub Service_GroupChanged(sender As Object, groupName As String)
        RunOnWindow(Sub()
                        RefreshGroupList()
                        Dim panel As AnsrvrGroupChatPanel = Nothing
                        Dim isMember As Boolean = AnsrvrService.IsMemberOf(groupName)
                        If _panels.TryGetValue(groupName, panel) Then
                            ' A group left or gone loses its chat tab.
                            If isMember Then panel.UpdateHeader(AnsrvrService.GetGroup(groupName)) Else RemoveGroupPage(panel)
                        End If
                        ' Only the group this window asked to join opens and takes focus. A
                        ' membership gained any other way just updates the list and the header.
                        If isMember AndAlso String.Equals(groupName, _joiningGroup, StringComparison.OrdinalIgnoreCase) Then
                            _joiningGroup = String.Empty
                            StatusLabel.Text = "Joined " & groupName & "."
                            ShowGroup(groupName, True)
                        End If
                    End Sub)
    End Sub

    Private Sub Service_GroupListReceived(sender As Object, e As EventArgs)
        RunOnWindow(Sub()
                        RefreshGroupList()
                        ' AddGroupPage skips groups that already have a tab, so this only adds
                        ' tabs for groups the list newly shows as joined.
                        For Each group In AnsrvrService.GetGroups().Where(Function(g) g.IsMember)
                            AddGroupPage(group.Name)
                        Next
                        StatusLabel.Text = "ANSRVR sent the list of your groups."
                    End Sub)
    End Sub

    Private Sub Service_DuplicateSuppressed(sender As Object, e As EventArgs)
        RunOnWindow(Sub() StatusLabel.Text = "ANSRVR did not pass on a message it had just relayed.")
    End Sub

    Private Sub Service_GroupDetailsReceived(sender As Object, e As AnsrvrService.GroupDetailsReceivedEventArgs)
        RunOnWindow(Sub()
                        RefreshGroupList()
                        ' IsDescriptionConfirmation decides which kind of reply the status line
                        ' names.
                        StatusLabel.Text = If(e.IsDescriptionConfirmation, "ANSRVR sent the description of ", "ANSRVR sent the member count of ") & e.GroupName & "."
                    End Sub)
    End Sub

    Private Sub Service_ProbeResolved(sender As Object, e As AnsrvrService.ProbeResolvedEventArgs)
        RunOnWindow(Sub()
                        ' A reply for a different name, for example a lookup that was replaced by
                        ' a later Join, is ignored.
                        If Not String.Equals(e.GroupName, _joiningGroup, StringComparison.OrdinalIgnoreCase) Then Return
                        ' A group that exists is joined straight away. For a missing group,
                        ' answering No clears the waiting join and the status line, and nothing is
                        ' sent.
                        If Not e.Exists AndAlso
                           MessageBox.Show(Me, "There is no group " & e.GroupName & " on ANSRVR. Create it by joining?", "Join Group",
                                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                            _joiningGroup = String.Empty
                            StatusLabel.Text = String.Empty
                            Return
                        End If
                        If SendCommand(AnsrvrProtocol.BuildJoinCommand(e.GroupName)) Then
                            StatusLabel.Text = If(e.Exists, "Joining ", "Creating ") & e.GroupName & "..."
                        Else
                            ' SendCommand has already written the reason to the status line, so
                            ' only the waiting join is cleared here.
                            _joiningGroup = String.Empty
                        End If
                    End Sub)
    End Sub

    Private Sub Store_Changed(sender As Object, e As EventArgs)
        RunOnWindow(Sub()
                        ' A store change can touch any group, so every panel reloads and recounts.
                        ' ReadSelectedGroup then marks the chat in front read again if the window
                        ' is active.
                        For Each panel In _panels.Values
                            panel.RefreshMessages()
                            UpdateTabText(panel)
                        Next
                        ReadSelectedGroup()
                    End Sub)
    End Sub

    Private Sub RefreshPanelDestinations(panel As AnsrvrGroupChatPanel)
        ' RefreshSendVia fills the panel's list with connections for ANSRVR and reports whether
        ' any can send. The panel can send only if one can and the station is also a member.
        Dim canSend As Boolean = Main.RefreshSendVia(panel.SendVia, AnsrvrProtocol.ServerCallsign, Nothing)
        panel.SetCanSend(canSend AndAlso AnsrvrService.IsMemberOf(panel.GroupName))
    End Sub

    Private Sub RefreshDestinations()
        ' Errors are logged and not thrown, because this runs from the constructor and from every
        ' timer tick.
        Try
            Main.RefreshSendVia(GroupsSendVia, AnsrvrProtocol.ServerCallsign, Nothing)
            For Each panel In _panels.Values
                RefreshPanelDestinations(panel)
            Next
        Catch ex As Exception
            Log("!!AnsrvrGroupsForm.RefreshDestinations: " & ex.Message)
        End Try
    End Sub

    Private Sub DestinationTimer_Tick(sender As Object, e As EventArgs) Handles DestinationTimer.Tick
        ' The periodic refresh keeps the send-via lists and each panel's send state in step with
        ' the connections and memberships.
        RefreshDestinations()
    End Sub

#End Region

End Class
