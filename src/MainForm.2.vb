' Runs the main form's status-strip indicators, message and author-note toasts, APRS object save
' and restore, the shutdown sequence and the live map cursor readout. Methods that background code
' may call marshal themselves onto the UI thread with BeginInvoke before touching controls.
' InitializeAuthorMessages builds the author-note label, menu item, toast, retry timer and service
' once. After that, service events drive RefreshAuthorMessagesView and UpdateAuthorStatusIcon, and
' a 2-second timer keeps retrying announcements until the form can show them. EndPinpoint is the
' shared exit path: it stops timers, disconnects devices, saves state (including the objects list
' that LoadAPRSObjects fills), releases the notes feature and hides every window before ending the
' process.
Imports GMap.NET
Imports GMap.NET.WindowsForms

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    '=== EVENTS STATUS BAR ===

    '=== HELPER FUNCTION - SET VISIBILITY ===

    Private Shared Sub SetStationMarkerVisibility(symbol As MapIcon, trackingPolygons As GMapPolygon(), isVisible As Boolean)
        ' Toggle the station icon
        If symbol IsNot Nothing Then
            ' Either argument may be Nothing, and each part is toggled on its own, so a station
            ' with an icon but no polygons (or the reverse) still changes visibility.
            symbol.IsVisible = isVisible
        End If

        ' Toggle the tracking polygons
        If trackingPolygons IsNot Nothing Then
            For Each polygon As GMapPolygon In trackingPolygons
                ' Nothing entries inside the array are skipped so one missing polygon does not
                ' stop the rest from being toggled.
                If polygon IsNot Nothing Then
                    polygon.IsVisible = isVisible
                End If
            Next
        End If
    End Sub

    '=== PERIODIC UPDATES ===
    Public Sub UpdateMsgStatusLabel()
        ' Callable from any thread. Off the UI thread it posts itself asynchronously and returns,
        ' so the label is changed only on the UI thread and the caller never waits.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(AddressOf UpdateMsgStatusLabel))
            Return
        End If

        ' Only the Inbox folder's unread count drives this label.
        Dim count As Integer = MessageStore.UnreadCount(MessageFolder.Inbox)

        If count > 0 Then
            ' Pluralises by count: 1 gives "1 New Msg" and 3 gives "3 New Msgs".
            Me.MsgStatusLabel.Text = $"{count} New Msg{If(count = 1, "", "s")}"
            Me.MsgStatusLabel.ForeColor = Color.OrangeRed
            Me.MsgStatusLabel.Visible = True
            ' The separator is shown and hidden together with the label, so no orphan divider is
            ' left on the strip.
            Me.MsgSeparatorLabel.Visible = True
        Else
            ' Any count of zero or below hides both items.
            Me.MsgStatusLabel.Visible = False
            Me.MsgSeparatorLabel.Visible = False
        End If
    End Sub

    Private Sub MsgStatusLabel_Click(sender As Object, e As EventArgs) Handles MsgStatusLabel.Click
        ' Opening here shares the restore-from-minimized handling used by the toast fallback.
        OpenMessagingForm()
    End Sub

    '=== EVENTS STATUS LABEL ===

    ''' <summary>
    ''' Update the events status label with the unread event count, colored by the worst severity.
    ''' </summary>
    Friend Sub UpdateEventsStatusLabel(unreadCount As Integer, worstSeverity As EventSeverity)
        If Me.InvokeRequired Then
            ' The lambda captures both arguments, so the posted call repeats with the same values
            ' on the UI thread.
            Me.BeginInvoke(New Action(Sub() UpdateEventsStatusLabel(unreadCount, worstSeverity)))
            Return
        End If

        ' Returns quietly until the events label has been created.
        If _eventsStatusLabel Is Nothing Then Return

        If unreadCount = 0 Then
            _eventsStatusLabel.Visible = False
            _eventsStatusSeparator.Visible = False
        Else
            _eventsStatusLabel.Text = $"{unreadCount} Event{If(unreadCount = 1, "", "s")}"
            ' Only Error severity turns the text crimson; every other worst severity uses
            ' orange-red.
            _eventsStatusLabel.ForeColor = If(worstSeverity = EventSeverity.Error,
                                              Color.Crimson,
                                              Color.OrangeRed)
            _eventsStatusLabel.Visible = True
            _eventsStatusSeparator.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' This method has no Handles clause, so it runs only when attached with AddHandler.
    ''' </summary>
    Private Sub EventsStatusLabel_Click(sender As Object, e As EventArgs)
        EventsList.Show()
        ' Show followed by BringToFront also raises a list that is already open behind other
        ' windows.
        EventsList.BringToFront()
    End Sub

    '=== MESSAGE TOAST ===

    Private Sub ShowMessageToast(fromCallsign As String, messageText As String)
        If Me.InvokeRequired Then
            ' Posted with the captured sender and text so the toast is built on the UI thread.
            Me.BeginInvoke(New Action(Sub() ShowMessageToast(fromCallsign, messageText)))
            Return
        End If
        ' A suppressed toast leaves _lastToastCallsign unchanged, so clicking an earlier toast
        ' still targets that toast's sender.
        If MessagingForm.Visible Then Return ' don't toast when the messaging form is open
        ' Remembered so OnToastClicked can open this sender's conversation later.
        _lastToastCallsign = fromCallsign
        _messageToast.ShowToast(fromCallsign, messageText, Me)
    End Sub

    Private Sub OnToastClicked(sender As Object, e As EventArgs)
        ' A thread opens only when the thread layout is chosen, a callsign has been recorded, and
        ' that callsign is a conversation addressee. In every other case the general messaging
        ' form opens instead.
        If IsThreadLayoutChosen AndAlso _lastToastCallsign <> String.Empty AndAlso
           IsConversationAddressee(_lastToastCallsign) Then
            OpenMessageThread(_lastToastCallsign)
        Else
            OpenMessagingForm()
        End If
    End Sub

    ''' <summary>
    ''' This method has no Handles clause, so it runs only when attached to the messaging form with
    ''' AddHandler.
    ''' </summary>
    Private Sub OnMessagingFormVisibleChanged(sender As Object, e As EventArgs)
        ' Refresh the unread count when the messaging form is shown or hidden.
        UpdateMsgStatusLabel()
    End Sub

    Private Sub OpenMessagingForm()
        ' Show alone leaves a minimized window minimized, so the window is restored before it is
        ' shown and activated.
        If MessagingForm.WindowState = FormWindowState.Minimized Then
            MessagingForm.WindowState = FormWindowState.Normal
        End If
        MessagingForm.Show()
        MessagingForm.BringToFront()
        MessagingForm.Activate()
    End Sub

    ''' <summary>
    ''' This method has no InvokeRequired check, so it must be called on the UI thread.
    ''' </summary>
    Public Sub UpdateFilterStatusLabel()
        If PacketFilterService.Config.Enabled Then
            FilterStatusLabel.Text = "Filter: On"
            FilterStatusLabel.ForeColor = Color.OrangeRed
            ' The tooltip tells whether the filter also applies to the Last Heard list or only to
            ' the map.
            FilterStatusLabel.ToolTipText = If(PacketFilterService.Config.ApplyToLastHeard,
                                               "Filter is active (map and Last Heard) — click to disable",
                                               "Filter is active (map only) — click to disable")
            ' The menu check mark is kept in step with the status label on both branches.
            PacketFilterToolStripMenuItem.Checked = True
        Else
            FilterStatusLabel.Text = "Filter: Off"
            FilterStatusLabel.ForeColor = SystemColors.ControlText
            FilterStatusLabel.ToolTipText = "Filter is off — click to enable"
            PacketFilterToolStripMenuItem.Checked = False
        End If
    End Sub

    Private Sub OptionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles OptionsToolStripMenuItem.Click

        Dim Options As New Options()

        ' The parenthesised Or chain reports any active TNC, GPS, APRS-IS link or weather/fire
        ' overlay. The reminder appears only when something is active and the reminder setting is
        ' on.
        If (IsAnyTncActive Or _gpsConnected Or _APRSISConnected Or _nexrad IsNot Nothing Or _warnings IsNot Nothing Or _wildfire IsNot Nothing) And My.Settings.remindConnectedDevices Then
            ConnectedWarning.ShowDialog()
        End If
        ' An Abort result from the options dialog shuts the application down.
        If Options.ShowDialog = DialogResult.Abort Then EndPinpoint()
        ' Runs after the modal dialog closes, because announcements are held back while any modal
        ' form is visible.
        RefreshAuthorMessagesView()
    End Sub

    Private Sub InitializeAuthorMessages()
        ' The whole setup sits in one Try, so a failure is only logged. Later members check their
        ' fields for Nothing before using them.
        Try
            _authorStatusSeparator = New ToolStripStatusLabel With {
                .Name = "AuthorMessagesSeparatorLabel",
                .Text = " | "
            }
            _authorStatusLabel = New ToolStripStatusLabel With {
                .Name = "AuthorMessagesStatusLabel",
                .DisplayStyle = ToolStripItemDisplayStyle.Image,
                .ImageScaling = ToolStripItemImageScaling.None,
                .ToolTipText = AuthorStatusToolTipNoUnread
            }
            AddHandler _authorStatusLabel.Click, AddressOf AuthorStatusLabel_Click
            Dim labelIndex = StatusStrip1.Items.IndexOf(ToolStripStatusLabel10)
            If labelIndex >= 0 Then
                ' Both inserts use the same index, so the separator ends up first, then the new
                ' label, then ToolStripStatusLabel10. For example, index 4 gives separator at 4,
                ' label at 5 and the existing label at 6.
                StatusStrip1.Items.Insert(labelIndex, _authorStatusLabel)
                StatusStrip1.Items.Insert(labelIndex, _authorStatusSeparator)
            Else
                ' When the reference label is absent, the separator and label are appended at the
                ' end in the same order.
                StatusStrip1.Items.Add(_authorStatusSeparator)
                StatusStrip1.Items.Add(_authorStatusLabel)
            End If

            Dim authorMessagesMenuItem As New ToolStripMenuItem("Notes from Sam")
            ' The menu item reuses the status label's click handler, so both open the same reader.
            AddHandler authorMessagesMenuItem.Click, AddressOf AuthorStatusLabel_Click
            Dim showMessagingIndex = ViewToolStripMenuItem1.DropDownItems.IndexOf(ShowMessagingFormToolStripMenuItem)
            If showMessagingIndex >= 0 Then
                ' Places the item directly after the Show Messaging entry.
                ViewToolStripMenuItem1.DropDownItems.Insert(showMessagingIndex + 1, authorMessagesMenuItem)
            Else
                ViewToolStripMenuItem1.DropDownItems.Add(authorMessagesMenuItem)
            End If

            _authorMessageToast = New AuthorMessageToastForm()
            AddHandler _authorMessageToast.ToastClicked, AddressOf AuthorStatusLabel_Click
            ' Ticks every 2000 ms while announcements are waiting for the form to be ready.
            _authorPopupRetryTimer = New Windows.Forms.Timer With {.Interval = 2000}
            AddHandler _authorPopupRetryTimer.Tick, AddressOf AuthorPopupRetryTimer_Tick
            _authorMessages = New AuthorMessageService()
            AddHandler _authorMessages.MessagesChanged, AddressOf AuthorMessages_MessagesChanged
            AddHandler _authorMessages.ReadStateChanged, AddressOf AuthorMessages_ReadStateChanged
            ' Handlers are attached, and the first icon update and announcement attempt run,
            ' before the service is started.
            UpdateAuthorStatusIcon()
            TryAnnounceAuthorMessages()
            _authorMessages.Start()
        Catch ex As Exception
            functions.Log("AuthorMessages: initialization failed: " & ex.Message)
        End Try
    End Sub

    Private Sub AuthorMessages_MessagesChanged(sender As Object, e As EventArgs)
        ' BeginInvoke needs a live window handle, so events that arrive after disposal, or before
        ' the handle exists, are dropped.
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Try
            ' Always posted, even on the UI thread, so the refresh runs after the current event
            ' finishes.
            Me.BeginInvoke(New Action(AddressOf RefreshAuthorMessagesView))
        Catch ex As InvalidOperationException
            ' Handle is no longer valid (shutdown race) - safe to ignore.
        End Try
    End Sub

    Private Sub AuthorMessages_ReadStateChanged(sender As Object, e As EventArgs)
        If Me.InvokeRequired Then
            ' The disposal check matters only when posting; on the UI thread the icon is updated
            ' directly.
            If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            Me.BeginInvoke(New Action(AddressOf UpdateAuthorStatusIcon))
        Else
            UpdateAuthorStatusIcon()
        End If
    End Sub

    Private Sub RefreshAuthorMessagesView()
        If _authorMessages Is Nothing Then Return
        Try
            UpdateAuthorStatusIcon()
            ' The reader is refreshed only when it exists, is not disposed and is visible.
            If _authorMessagesForm IsNot Nothing AndAlso Not _authorMessagesForm.IsDisposed AndAlso _authorMessagesForm.Visible Then
                _authorMessagesForm.RefreshMessages()
            End If
            TryAnnounceAuthorMessages()
        Catch ex As Exception
            functions.Log("AuthorMessages: refresh failed: " & ex.Message)
        End Try
    End Sub

    Private Sub UpdateAuthorStatusIcon()
        If _authorMessages Is Nothing OrElse _authorStatusLabel Is Nothing Then Return
        Try
            Dim unreadCount = _authorMessages.GetUnreadCount()
            ' _authorBadgeCount holds the last drawn count, so the icon bitmap is rebuilt only
            ' when the unread count changes.
            If unreadCount = _authorBadgeCount Then Return
            ' Scales from the 96 DPI baseline; for example, a 144 DPI display gives 1.5.
            Dim dpiScale = Me.DeviceDpi / 96.0F
            Dim icon = AuthorMessagesForm.CreateStatusIcon(unreadCount, dpiScale, StatusStrip1.ForeColor)
            ' The old image is taken before the swap and disposed only after the label holds the
            ' new one, so the label never points at a disposed bitmap.
            Dim oldIcon = _authorStatusLabel.Image
            _authorStatusLabel.Image = icon
            If oldIcon IsNot Nothing Then
                oldIcon.Dispose()
            End If
            _authorStatusLabel.ToolTipText = If(unreadCount = 0,
                        AuthorStatusToolTipNoUnread,
                        $"{unreadCount} unread note{If(unreadCount = 1, "", "s")} from Sam, N0CALL - click to open")
            ' Recorded only after a successful redraw, so a failure leaves the old count and the
            ' next call tries again.
            _authorBadgeCount = unreadCount
        Catch ex As Exception
            functions.Log("AuthorMessages: could not update status icon: " & ex.Message)
        End Try
    End Sub

    Private Sub TryAnnounceAuthorMessages()
        If _authorMessages Is Nothing OrElse _authorMessageToast Is Nothing Then Return
        ' With nothing pending, the retry timer is stopped so it no longer ticks.
        If Not _authorMessages.HasMessagesToAnnounce() Then
            _authorPopupRetryTimer.Stop()
            Return
        End If
        If Not IsReadyForAuthorPopup() Then
            ' Not ready: the timer is started or kept running, and the tick handler calls back
            ' into this method.
            _authorPopupRetryTimer.Start()
            Return
        End If
        _authorPopupRetryTimer.Stop()
        ' Messages are taken only once the form is ready, so none are used up while a toast cannot
        ' be shown.
        Dim pending = _authorMessages.TakeMessagesToAnnounce()
        Dim authorMessagesFormIsOpen = _authorMessagesForm IsNot Nothing AndAlso
                                       Not _authorMessagesForm.IsDisposed AndAlso
                                       _authorMessagesForm.Visible
        ' If the reader is already open, the taken messages get no toast, since the reader shows
        ' them directly.
        If pending.Count > 0 AndAlso Not authorMessagesFormIsOpen Then
            _authorMessageToast.ShowToast(pending, Me)
        End If
    End Sub

    Private Function IsReadyForAuthorPopup() As Boolean
        ' A hidden or minimized main form is not ready.
        If Not Me.Visible OrElse Me.WindowState = FormWindowState.Minimized Then Return False
        For Each openForm As Form In Windows.Forms.Application.OpenForms
            ' Any visible modal form, such as Options or the license dialog, blocks the popup.
            If openForm.Modal AndAlso openForm.Visible Then Return False
        Next
        Return True
    End Function

    Private Sub AuthorPopupRetryTimer_Tick(sender As Object, e As EventArgs)
        TryAnnounceAuthorMessages()
    End Sub

    Private Sub AuthorStatusLabel_Click(sender As Object, e As EventArgs)
        If _authorMessages Is Nothing Then Return

        Try
            ' The toast is hidden first, so it does not stay over the reader.
            _authorMessageToast?.Hide()

            ' A closed reader is disposed, so a new one is created with the main form as owner.
            If _authorMessagesForm Is Nothing OrElse _authorMessagesForm.IsDisposed Then
                _authorMessagesForm = New AuthorMessagesForm(_authorMessages)
                ' Shown with the main form as owner.
                _authorMessagesForm.Show(Me)
            Else
                If _authorMessagesForm.WindowState = FormWindowState.Minimized Then
                    _authorMessagesForm.WindowState = FormWindowState.Normal
                End If
                _authorMessagesForm.Show()
                _authorMessagesForm.BringToFront()
                _authorMessagesForm.Activate()
            End If

            ' Runs on both paths, so the reader always shows current messages with the first
            ' unread one selected.
            _authorMessagesForm.RefreshMessages()
            _authorMessagesForm.SelectFirstUnread()
        Catch ex As Exception
            functions.Log("AuthorMessages: could not open reader: " & ex.Message)
        End Try
    End Sub

    Private Sub ShutdownAuthorMessages()
        Try
            If _authorPopupRetryTimer IsNot Nothing Then
                ' The timer is stopped first, so no tick can call TryAnnounceAuthorMessages during
                ' teardown.
                _authorPopupRetryTimer.Stop()
                _authorPopupRetryTimer.Dispose()
            End If
            If _authorMessages IsNot Nothing Then
                ' Handlers are removed before the service is disposed, so late events cannot reach
                ' this form.
                RemoveHandler _authorMessages.MessagesChanged, AddressOf AuthorMessages_MessagesChanged
                RemoveHandler _authorMessages.ReadStateChanged, AddressOf AuthorMessages_ReadStateChanged
                _authorMessages.Dispose()
            End If
            _authorMessagesForm?.Dispose()
            _authorMessageToast?.Dispose()
            If _authorStatusLabel IsNot Nothing Then
                ' The label's image is a bitmap generated by UpdateAuthorStatusIcon, so it is
                ' detached and disposed here.
                Dim oldIcon = _authorStatusLabel.Image
                _authorStatusLabel.Image = Nothing
                If oldIcon IsNot Nothing Then
                    oldIcon.Dispose()
                End If
            End If
        Catch ex As Exception
            functions.Log("AuthorMessages: shutdown error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves all APRS objects on the map to disk so they survive a restart.
    ''' Full path is APRSObjectPersistence.GetDefaultFilePath().
    ''' </summary>
    Public Sub SaveAPRSObjects()
        ' Errors are logged rather than thrown, so the shutdown path that calls this keeps going.
        Try
            Dim filePath = APRSObjectPersistence.GetDefaultFilePath()
            APRSObjectPersistence.Save(objects, filePath)
            functions.Log($"SaveAPRSObjects: Saved {objects.Count} object(s) to {filePath}")
        Catch ex As Exception
            functions.Log("!!Error in SaveAPRSObjects: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads APRS objects from disk and adds them to the map.
    ''' </summary>
    Private Sub LoadAPRSObjects()
        Try
            Dim filePath = APRSObjectPersistence.GetDefaultFilePath()
            Dim records = APRSObjectPersistence.Load(filePath)

            ' An empty result only logs and leaves the map unchanged.
            If records.Count = 0 Then
                functions.Log($"LoadAPRSObjects: No saved objects found at {filePath}")
                Return
            End If

            For Each rec In records
                ' Records without a name, symbol table or symbol ID cannot build a marker, so they
                ' are skipped with a log entry.
                If String.IsNullOrWhiteSpace(rec.ObjectName) OrElse
                   String.IsNullOrWhiteSpace(rec.SymbolTable) OrElse
                   String.IsNullOrWhiteSpace(rec.SymbolID) Then
                    functions.Log("LoadAPRSObjects: Skipping record with missing fields.")
                    Continue For
                End If

                ' Generate a unique tag for this restored object
                Dim tag = "objwpt" & Guid.NewGuid.ToString("N")
                Dim pointLatLng = New PointLatLng(rec.Latitude, rec.Longitude)

                ' Create the map marker
                Dim symbol = New MapIcon(pointLatLng, rec.SymbolTable, rec.SymbolID, rec.ObjectName, 90, True)
                symbol.TooltipStyle = TooltipStyle.Rounded
                symbol.TooltipCornerRadius = 0
                symbol.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
                ' The opacity setting is a percentage, so 80 becomes 0.8.
                symbol.TooltipBackOpacity = My.Settings.mapTooltipOpacity / 100
                symbol.TooltipBorderColor = My.Settings.mapTooltipBorderColor
                symbol.TooltipBorderOpacity = My.Settings.mapTooltipOpacity / 100
                symbol.TooltipBorderWidth = 1
                symbol.TooltipTextColor = My.Settings.mapTooltipFontColor
                If rec.ShowTooltip Then
                    symbol.ToolTipMode = MarkerTooltipMode.Always
                Else
                    symbol.ToolTipMode = MarkerTooltipMode.OnMouseOver
                End If
                symbol.TooltipLeaderLine = True
                symbol.TooltipLeaderLineWidth = 1
                ' Anchors the leader line at the icon centre; a 32-pixel icon gives (16, 16).
                symbol.TooltipLeaderLineAnchorOffset = New Point(My.Settings.mapIconSizeInPixels / 2, My.Settings.mapIconSizeInPixels / 2)
                symbol.ToolTip.Format.LineAlignment = StringAlignment.Center
                symbol.ToolTip.Format.Alignment = StringAlignment.Center
                symbol.TooltipFont = New Font("Arial", My.Settings.mapTooltipFontSize, FontStyle.Regular)
                symbol.TooltipMaxWidth = 0
                symbol.TooltipPaddingH = 3
                symbol.TooltipPaddingV = 3
                symbol.ToolTipText = rec.ObjectName
                ' The same tag is stored on the marker and on the APRSObject, which links the two.
                symbol.Tag = tag
                If rec.ShowTooltip Then
                    symbol.ToolTipMode = MarkerTooltipMode.Always
                Else
                    symbol.ToolTipMode = MarkerTooltipMode.OnMouseOver
                End If

                ' Add to the in-memory objects list
                Dim loadedObject = New APRSObject With {
                        .objectName = rec.ObjectName,
                        .showTooltip = rec.ShowTooltip,
                        .symbol = symbol,
                        .symboltable = rec.SymbolTable,
                        .symbolID = rec.SymbolID,
                        .comment = rec.Comment,
                        .intervalMinutes = rec.IntervalMinutes,
                        .latitude = rec.Latitude,
                        .longitude = rec.Longitude,
                        .altitude = rec.Altitude,
                        .lastBeacon = rec.LastBeacon,
                        .tag = tag,
                        .isSentOnTnc1 = If(
                            rec.IsSentOnTnc1.HasValue,
                            rec.IsSentOnTnc1.Value,
                            TncSettings.Load(1).BeaconEnabled),
                        .isSentOnTnc2 = If(rec.IsSentOnTnc2.HasValue,
                                           rec.IsSentOnTnc2.Value,
                                           False),
                        .isSentToAprsIs = If(rec.IsSentToAprsIs.HasValue,
                            rec.IsSentToAprsIs.Value,
                            TncSettings.AprsIsBeaconEnabled)
                    }
                ' Records saved without per-destination flags use defaults: TNC 1 follows its
                ' beacon setting, TNC 2 is off, and APRS-IS follows its beacon setting. Each
                ' object goes into both the list and the overlay.
                objects.Add(loadedObject)
                objectOverlay.Markers.Add(symbol)
            Next

            functions.Log($"LoadAPRSObjects: Restored {records.Count} object(s) from {filePath}")

        Catch ex As Exception
            ' An exception partway through keeps the objects already added and skips the rest.
            functions.Log($"!!Error in LoadAPRSObjects: {ex.Message}")
        End Try
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        EndPinpoint()
    End Sub

    ''' <summary>
    ''' Returns False only when the license is declined; otherwise it returns True.
    ''' </summary>
    Private Function checkFirstTimeRun() As Boolean
        Dim License As New License
        Dim Options As New Options

        ' After a first-run session this flag decides whether the license, welcome and options
        ' dialogs appear again.
        If My.Settings.firstTimeRun Then
            '=== RUN ONLY ONCE FOR FIRST TIME USERS =================================================

            functions.Log("checkFirstTimeRun: PinPoint running for the first time")

            'Display License Agreement
            If License.ShowDialog = DialogResult.Yes Then

                functions.Log("checkFirstTimeRun: Software License Agreement Accepted")

                'Show welcome and getting started info
                Using WelcomeForm As New WelcomeForm()
                    WelcomeForm.ShowDialog(Me)
                End Using

            Else
                'Did not agree to license
                functions.Log("checkFirstTimeRun: Software License Agreement Declined")

                'Show license declined instructions
                Using LicenseDeclinedForm As New LicenseDeclinedForm()
                    LicenseDeclinedForm.ShowDialog(Me)
                End Using

                ' A declined license returns at once, so the welcome and options dialogs are
                ' skipped.
                Return False

            End If

            'Display Options dialog
            Splash.Hide()
            ' The splash screen is hidden while options are open, so it cannot cover the dialog.
            ' Abort exits the application.
            If Options.ShowDialog = DialogResult.Abort Then EndPinpoint()
            Splash.Show()
            Return True

        Else

            Return True

        End If

    End Function

    ''' <summary>
    ''' This method has no Handles clause, so it runs only when attached with AddHandler.
    ''' </summary>
    Private Sub Main_Closing(sender As Object, e As EventArgs)
        EndPinpoint()
    End Sub

    Private Sub EndPinpoint()
        ' The watchdog is stopped before devices disconnect.
        If _watchdogTimer IsNot Nothing Then _watchdogTimer.Stop()
        DisposeBeaconSchedules()
        For Each tnc In Tncs
            ' Each TNC is disconnected only if still connected, and then disposed in every case.
            If tnc.State <> ConnectionState.Disconnected Then
                tnc.Disconnect()
            End If
            tnc.Dispose()
        Next
        If _APRSISConnected Then
            DisconnectAPRSIS()
        End If
        If _gpsConnected Then
            disconnectGPS(False)
        End If
        ' Window layout, map position, objects, messages and filter settings are saved after
        ' devices are disconnected.
        saveWindows()
        saveMapPosition()
        SaveAPRSObjects()
        MessageStore.Save()
        PacketFilterService.Save()
        PacketFilterService.SavePresets()
        ' The author-note service is released after the saves, followed by the update check, the
        ' tooltip font and the sprite sheets.
        ShutdownAuthorMessages()
        StopPeriodicUpdateCheck()
        functions.Log("Graceful shutdown of PinPoint")
        _tooltipFont?.Dispose()
        functions.DisposeSpriteSheets()

        ' Instantly hide all visible windows for immediate UI response
        HideAllWindowsForShutdown()

        End
    End Sub

    Private Sub HideAllWindowsForShutdown()
        Try
            ' Copies OpenForms into a list first, so the loop does not iterate the live collection
            ' while forms change state.
            For Each openForm As Form In Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
                If openForm IsNot Me AndAlso Not openForm.IsDisposed Then
                    openForm.Hide()
                End If
            Next
            ' The main form is hidden last, after every other form.
            Me.Hide()
        Catch ex As Exception
            functions.Log("HideAllWindowsForShutdown: " & ex.Message)
        End Try
    End Sub

    Private Sub ZoomOutButton_Click(sender As Object, e As EventArgs) Handles ZoomOutButton.Click
        ' Zoom changes by one level and stays within the configured minimum and maximum.
        If MapControl1.Zoom > My.Settings.mapMinZoom Then
            MapControl1.Zoom -= 1
        End If
    End Sub

    Private Sub ZoomInButton_Click(sender As Object, e As EventArgs) Handles ZoomInButton.Click
        If MapControl1.Zoom < My.Settings.mapMaxZoom Then
            MapControl1.Zoom += 1
        End If
    End Sub

    Private Sub MapControl1_MouseMove(sender As Object, e As MouseEventArgs) Handles MapControl1.MouseMove
        _mouseLatitude = MapControl1.FromLocalToLatLng(e.X, e.Y).Lat
        _mouseLongitude = MapControl1.FromLocalToLatLng(e.X, e.Y).Lng
        ' The grid square is computed from the same converted coordinates shown in the latitude
        ' and longitude labels.
        _mouseGrid = functions.ConvertLatLonToGrid(_mouseLatitude, _mouseLongitude)

        LatLabel.Text = functions.formatDisplayDegrees(_mouseLatitude, 0)
        LonLabel.Text = functions.formatDisplayDegrees(_mouseLongitude, 1)
        GridLabel.Text = _mouseGrid

        ' A marker move comes first, then track drawing, then distance measuring. Each one exits
        ' early, so the distance label is left untouched in those modes.
        If _isMovingMarker AndAlso _movingMarker IsNot Nothing Then
            _movingMarker.Position = New PointLatLng(_mouseLatitude, _mouseLongitude)
            MapControl1.Invalidate()
            Exit Sub
        End If
        If _isDrawingTrack Then
            UpdateTrackRubberBand()
            Exit Sub
        End If
        If _isMeasuringDistance Then
            UpdateMeasureDistance()
            Exit Sub
        End If

        ' Calculate distance and course to mouse position
        Dim course As Double
        Dim Distance As Double
        ' Our own altitude is passed for both ends, so the result ignores any height difference.
        Call functions.getCourseAndDistance(_myLatitude, _myLongitude, _myAltitude, _mouseLatitude, _mouseLongitude, _myAltitude, course, Distance)

        'Update display info
        If _metric = False Then
            ' Chr(176) is the degree sign.
            MarkerLabel.Text = ("Distance:    " & Distance.ToString("###0.00") & " miles at " & course.ToString & Chr(176))
        Else
            ' Metric mode converts miles and rounds to two places; for example, 10 miles becomes
            ' 16.09 km.
            MarkerLabel.Text = ("Distance:    " & Math.Round(functions.convertMilesToKilometers(Distance), 2).ToString("###0.00") & " km at " & course.ToString & Chr(176))
        End If
    End Sub

End Class
