#Region "Imports"

Imports System.ComponentModel
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json.Linq

#End Region

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter

#Region "Variables"

    '   ADS-B aircraft overlay manager

#End Region

#Region "Author Messages"

    ' The unread icon's tooltip on the main status bar.
    Private Const AuthorStatusToolTipNoUnread As String = "Notes from Alex, N0CALL - click to open"

    ''' <summary>
    ''' Builds the status bar icon, menu entry, toast and retry timer before creating the
    ''' service, so every handler and control exists before any service event can arrive. Any
    ''' failure is logged and the rest of the form keeps working without notes.
    ''' </summary>
    Private Sub InitializeAuthorMessages()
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

            ' Both inserts use the same index, so the label is pushed right by the separator.
            ' With ToolStripStatusLabel10 at 5, the order becomes separator 5, icon 6,
            ' ToolStripStatusLabel10 7.
            Dim labelIndex As Integer = StatusStrip1.Items.IndexOf(ToolStripStatusLabel10)
            If labelIndex >= 0 Then
                StatusStrip1.Items.Insert(labelIndex, _authorStatusLabel)
                StatusStrip1.Items.Insert(labelIndex, _authorStatusSeparator)
            Else
                StatusStrip1.Items.Add(_authorStatusSeparator)
                StatusStrip1.Items.Add(_authorStatusLabel)
            End If

            Dim viewNotesMenuItem As New ToolStripMenuItem("Notes from Alex")
            AddHandler viewNotesMenuItem.Click, AddressOf AuthorStatusLabel_Click

            ' Puts the menu entry directly after the messaging item, or at the end of the View
            ' menu when that item is absent.
            Dim menuIndex As Integer = ViewToolStripMenuItem1.DropDownItems.IndexOf(ShowMessagingFormToolStripMenuItem)
            If menuIndex >= 0 Then
                ViewToolStripMenuItem1.DropDownItems.Insert(menuIndex + 1, viewNotesMenuItem)
            Else
                ViewToolStripMenuItem1.DropDownItems.Add(viewNotesMenuItem)
            End If

            _authorMessageToast = New AuthorMessageToastForm()
            ' The status icon, the menu entry and the toast all open the reader through the
            ' same handler.
            AddHandler _authorMessageToast.ToastClicked, AddressOf AuthorStatusLabel_Click

            _authorPopupRetryTimer = New Timer With {.Interval = 2000}
            AddHandler _authorPopupRetryTimer.Tick, AddressOf AuthorPopupRetryTimer_Tick

            _authorMessages = New AuthorMessageService()
            AddHandler _authorMessages.MessagesChanged, AddressOf AuthorMessages_MessagesChanged
            AddHandler _authorMessages.ReadStateChanged, AddressOf AuthorMessages_ReadStateChanged

            ' Shows the icon and any pending announcement before Start, so the window reflects
            ' whatever the service already holds; handlers were attached first, so changes
            ' raised after Start are not missed.
            UpdateAuthorStatusIcon()
            TryAnnounceAuthorMessages()

            _authorMessages.Start()
        Catch ex As Exception
            functions.Log("AuthorMessages: initialization failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' May be raised off the UI thread, so the refresh is posted with BeginInvoke. The handle
    ''' can vanish between the guard and the call during closing, which raises
    ''' InvalidOperationException.
    ''' </summary>
    Private Sub AuthorMessages_MessagesChanged(sender As Object, e As EventArgs)
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        Try
            BeginInvoke(New Action(AddressOf RefreshAuthorMessagesView))
        Catch ex As InvalidOperationException
            ' The form is closing; there is nothing left to refresh.
        End Try
    End Sub

    ''' <summary>
    ''' Handles being raised both on the UI thread, where the icon is updated directly, and on
    ''' other threads, where the update is posted.
    ''' </summary>
    Private Sub AuthorMessages_ReadStateChanged(sender As Object, e As EventArgs)
        If InvokeRequired Then
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            BeginInvoke(New Action(AddressOf UpdateAuthorStatusIcon))
        Else
            UpdateAuthorStatusIcon()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after new notes arrive: it updates the badge, refreshes the reader
    ''' only if it is showing, then tries to announce.
    ''' </summary>
    Private Sub RefreshAuthorMessagesView()
        If _authorMessages Is Nothing Then Exit Sub
        Try
            UpdateAuthorStatusIcon()

            If _authorMessagesForm IsNot Nothing AndAlso
               Not _authorMessagesForm.IsDisposed AndAlso
               _authorMessagesForm.Visible Then
                _authorMessagesForm.RefreshMessages()
            End If

            TryAnnounceAuthorMessages()
        Catch ex As Exception
            functions.Log("AuthorMessages: refresh failed: " & ex.Message)
        End Try
    End Sub

    Private Sub UpdateAuthorStatusIcon()
        ' Guard against being called before InitializeAuthorMessages has run
        ' (MessagesChanged from the first successful poll can fire before then).
        If _authorMessages Is Nothing OrElse _authorStatusLabel Is Nothing Then Exit Sub
        Try
            Dim unreadCount As Integer = _authorMessages.GetUnreadCount()

            ' The icon carries both the "Notes" look and a yellow unread-count
            ' badge, drawn in code. Redraw it when the badge value changes.
            If unreadCount = _authorBadgeCount AndAlso _authorStatusLabel.Image IsNot Nothing Then Exit Sub

            ' DPI-aware render, recolored to the status bar's theme colour.
            Dim dpiScale As Single = ScreenDpi() / 96.0F
            ' Scale is device DPI over 96, so 144 DPI gives 1.5. The bitmap is drawn fresh for
            ' the current count and status bar text colour.
            Dim newIcon As Bitmap = AuthorMessagesForm.CreateStatusIcon(unreadCount, dpiScale, StatusStrip1.ForeColor)
            ' The new image is assigned before the old one is disposed, so the label never
            ' holds a disposed image.
            Dim oldIcon As Image = _authorStatusLabel.Image
            _authorStatusLabel.Image = newIcon
            oldIcon?.Dispose()

            ' For example, 1 unread gives the singular "note" and 3 gives "notes"; 0 restores
            ' the default tooltip.
            _authorStatusLabel.ToolTipText =
                If(unreadCount = 0,
                   AuthorStatusToolTipNoUnread,
                   $"{unreadCount} unread note{If(unreadCount = 1, "", "s")} from Alex, N0CALL - click to open")
            ' Recorded only after a successful redraw, so a failure leaves the old count and
            ' the next call tries again.
            _authorBadgeCount = unreadCount
        Catch ex As Exception
            functions.Log("AuthorMessages: could not update status icon: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Either stops the retry timer when nothing is waiting, starts it when the window is not
    ''' ready, or takes the waiting messages and shows the toast.
    ''' </summary>
    Private Sub TryAnnounceAuthorMessages()
        If _authorMessages Is Nothing OrElse _authorMessageToast Is Nothing Then Exit Sub

        If Not _authorMessages.HasMessagesToAnnounce() Then
            _authorPopupRetryTimer.Stop()
            Exit Sub
        End If

        ' Not ready means the timer keeps ticking every 2 seconds and calling back here, until
        ' the window is ready or nothing is left to announce.
        If Not IsReadyForAuthorPopup() Then
            _authorPopupRetryTimer.Start()
            Exit Sub
        End If

        _authorPopupRetryTimer.Stop()

        ' Messages are taken whether or not the reader is open. The toast appears only when
        ' the reader is not visible, and not when the list is empty.
        Dim messages As List(Of AuthorMessageView) = _authorMessages.TakeMessagesToAnnounce()
        Dim formIsOpen As Boolean = _authorMessagesForm IsNot Nothing AndAlso
                                    Not _authorMessagesForm.IsDisposed AndAlso
                                    _authorMessagesForm.Visible
        If messages.Count > 0 AndAlso Not formIsOpen Then
            _authorMessageToast.ShowToast(messages, Me)
        End If
    End Sub

    ''' <summary>
    ''' The toast waits while the main window is hidden or minimized, or while any visible modal
    ''' dialog is open, such as the first-run license or options dialogs.
    ''' </summary>
    Private Function IsReadyForAuthorPopup() As Boolean
        If Not Visible OrElse WindowState = FormWindowState.Minimized Then Return False

        For Each openForm As Form In Application.OpenForms
            If openForm.Modal AndAlso openForm.Visible Then Return False
        Next

        Return True
    End Function

    Private Sub AuthorPopupRetryTimer_Tick(sender As Object, e As EventArgs)
        TryAnnounceAuthorMessages()
    End Sub

    ''' <summary>
    ''' Hides the toast, then opens the reader. It reuses a live reader by restoring, showing
    ''' and activating it; otherwise it creates one owned by this form. In both cases it
    ''' refreshes the reader and selects the first unread note.
    ''' </summary>
    Private Sub AuthorStatusLabel_Click(sender As Object, e As EventArgs)
        If _authorMessages Is Nothing Then Exit Sub
        Try
            _authorMessageToast?.Hide()

            If _authorMessagesForm Is Nothing OrElse _authorMessagesForm.IsDisposed Then
                _authorMessagesForm = New AuthorMessagesForm(_authorMessages)
                _authorMessagesForm.Show(Me)
            Else
                If _authorMessagesForm.WindowState = FormWindowState.Minimized Then
                    _authorMessagesForm.WindowState = FormWindowState.Normal
                End If
                _authorMessagesForm.Show()
                _authorMessagesForm.BringToFront()
                _authorMessagesForm.Activate()
            End If

            _authorMessagesForm.RefreshMessages()
            _authorMessagesForm.SelectFirstUnread()
        Catch ex As Exception
            functions.Log("AuthorMessages: could not open reader: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped first so no tick reaches a disposed service. Handlers are removed
    ''' before the service is disposed so late events cannot reach this form. The icon is
    ''' detached from the label before it is disposed.
    ''' </summary>
    Private Sub ShutdownAuthorMessages()
        Try
            If _authorPopupRetryTimer IsNot Nothing Then
                _authorPopupRetryTimer.Stop()
                _authorPopupRetryTimer.Dispose()
            End If

            If _authorMessages IsNot Nothing Then
                RemoveHandler _authorMessages.MessagesChanged, AddressOf AuthorMessages_MessagesChanged
                RemoveHandler _authorMessages.ReadStateChanged, AddressOf AuthorMessages_ReadStateChanged
                _authorMessages.Dispose()
            End If

            _authorMessagesForm?.Dispose()
            _authorMessageToast?.Dispose()

            If _authorStatusLabel IsNot Nothing Then
                Dim oldIcon As Image = _authorStatusLabel.Image
                _authorStatusLabel.Image = Nothing
                oldIcon?.Dispose()
            End If
        Catch ex As Exception
            functions.Log("AuthorMessages: shutdown error: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "APRSObject Persistence"

    '   Save all APRS objects to disk. Called from EndPinpoint().
    Public Sub SaveAPRSObjects()
        ' Errors are logged rather than thrown, so EndPinpoint continues with the remaining
        ' saves.
        Try
            Dim path = APRSObjectPersistence.GetDefaultFilePath()
            APRSObjectPersistence.Save(objects, path)
            functions.Log("SaveAPRSObjects: Saved " & objects.Count.ToString & " object(s) to " & path)
        Catch ex As Exception
            functions.Log("!!Error in SaveAPRSObjects: " & ex.Message)
        End Try
    End Sub

    '   --- Restore APRS objects saved during the previous session ---
    Private Sub LoadAPRSObjects()
        Try
            Dim path = APRSObjectPersistence.GetDefaultFilePath()
            Dim records = APRSObjectPersistence.Load(path)

            ' An empty result only logs and returns, so the objects list and overlay stay
            ' unchanged.
            If records.Count = 0 Then
                functions.Log("LoadAPRSObjects: No saved objects found at " & path)
                Exit Sub
            End If

            For Each rec In records
                ' A record needs a name, symbol table and symbol ID; null, empty or
                ' whitespace-only values cause the record to be skipped.
                If String.IsNullOrWhiteSpace(rec.ObjectName) OrElse
                   String.IsNullOrWhiteSpace(rec.SymbolTable) OrElse
                   String.IsNullOrWhiteSpace(rec.SymbolID) Then
                    functions.Log("LoadAPRSObjects: Skipping record with missing fields.")
                    Continue For
                End If

                ' Builds a new tag each session from "objwpt" plus the 32 hex digits of a
                ' fresh GUID. Tags are not kept across sessions, and the same tag links the
                ' marker and its APRSObject.
                Dim objectTag As String = "objwpt" & Guid.NewGuid().ToString("N")
                Dim center As New PointLatLng(rec.Latitude, rec.Longitude)
                Dim objectIcon As New MapIcon(center, rec.SymbolTable, rec.SymbolID, rec.ObjectName, 90, True)
                objectIcon.TooltipStyle = TooltipStyle.Rounded
                objectIcon.TooltipCornerRadius = 0
                objectIcon.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
                ' Opacity settings are percentages; a setting of 80 gives 0.8.
                objectIcon.TooltipBackOpacity = My.Settings.mapTooltipOpacity / 100.0
                objectIcon.TooltipBorderColor = My.Settings.mapTooltipBorderColor
                objectIcon.TooltipBorderOpacity = My.Settings.mapTooltipOpacity / 100.0
                objectIcon.TooltipBorderWidth = 1
                objectIcon.TooltipTextColor = My.Settings.mapTooltipFontColor
                If rec.ShowTooltip Then
                    objectIcon.ToolTipMode = MarkerTooltipMode.Always
                Else
                    objectIcon.ToolTipMode = MarkerTooltipMode.OnMouseOver
                End If
                objectIcon.TooltipLeaderLine = True
                objectIcon.TooltipLeaderLineWidth = 1
                ' Anchors the leader line half an icon size in on each axis; a 32 pixel icon
                ' gives (16, 16).
                objectIcon.TooltipLeaderLineAnchorOffset = New Point(My.Settings.mapIconSizeInPixels / 2, My.Settings.mapIconSizeInPixels / 2)
                objectIcon.ToolTip.Format.LineAlignment = StringAlignment.Center
                objectIcon.ToolTip.Format.Alignment = StringAlignment.Center
                objectIcon.TooltipFont = New Font("Arial", My.Settings.mapTooltipFontSize, FontStyle.Regular)
                objectIcon.TooltipMaxWidth = 0
                objectIcon.TooltipPaddingH = 3
                objectIcon.TooltipPaddingV = 3

                objectIcon.ToolTipText = rec.ObjectName
                objectIcon.Tag = objectTag
                objectIcon.ToolTipMode = If(rec.ShowTooltip, MarkerTooltipMode.Always, MarkerTooltipMode.OnMouseOver)

                Dim newAPRSobject As New APRSObject With {
                    .objectName = rec.ObjectName,
                    .showTooltip = rec.ShowTooltip,
                    .symbol = objectIcon,
                    .symboltable = rec.SymbolTable,
                    .symbolID = rec.SymbolID,
                    .comment = rec.Comment,
                    .intervalMinutes = rec.IntervalMinutes,
                    .latitude = rec.Latitude,
                    .longitude = rec.Longitude,
                    .altitude = rec.Altitude,
                    .lastBeacon = rec.LastBeacon,
                    .tag = objectTag,
                    .isSentOnTnc1 = If(rec.IsSentOnTnc1, TncSettings.Load(1).BeaconEnabled),
                    .isSentOnTnc2 = If(rec.IsSentOnTnc2, False),
                    .isSentToAprsIs = If(rec.IsSentToAprsIs, TncSettings.AprsIsBeaconEnabled)
                }
                ' The icon goes into both the shared objects list, which SaveAPRSObjects
                ' writes out at shutdown, and the object overlay that draws it.
                objects.Add(newAPRSobject)
                objectOverlay.Markers.Add(objectIcon)
            Next

            functions.Log("LoadAPRSObjects: Restored " & records.Count.ToString & " object(s) from " & path)

        Catch ex As Exception
            functions.Log("!!Error in LoadAPRSObjects: " & ex.Message)
        End Try
    End Sub

    '   --- Exit PinPoint application ---
    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        ' Exiting from the menu asks the same unexported-drawings question as closing the
        ' window; declining does nothing.
        If ConfirmExitWithUnexportedDrawings() Then
            EndPinpoint()
        End If
    End Sub

    '   --- Check if first time running app ---
    '   TRUE = run started (no EULA or acceptable defaults)
    '   FALSE = run ended 
    Private Function checkFirstTimeRun() As Boolean
        ' Both dialogs are constructed on every call, but are shown only on the first run.
        Dim licenseForm As New License
        Dim optionsForm As New Options

        '   BEGIN   Software License Agreement on First Run  
        If My.Settings.firstTimeRun Then
            functions.Log("checkFirstTimeRun: PinPoint running for the first time")
            ' Only Yes counts as acceptance. Any other result, including closing the dialog,
            ' shows the declined notice and returns False.
            Dim result As DialogResult = licenseForm.ShowDialog()
            If result = DialogResult.Yes Then
                functions.Log("checkFirstTimeRun: Software License Agreement Accepted")
                Using welcomeDialog As New WelcomeForm
                    welcomeDialog.ShowDialog(Me)
                End Using
            Else
                functions.Log("checkFirstTimeRun: Software License Agreement Declined")
                Using licenseDeclined As New LicenseDeclinedForm
                    licenseDeclined.ShowDialog(Me)
                End Using
                Return False
            End If

            '   BEGIN Options dialog
            splash.Hide()
            ' The splash is hidden while options are edited. Abort runs EndPinpoint, which
            ' ends the process, so the splash is not shown again in that case.
            result = optionsForm.ShowDialog()
            If result = DialogResult.Abort Then EndPinpoint()
            splash.Show()
            '   END   Options dialog

            Return True
        End If
        '   END   Software License Agreement on First Run

        Return True
    End Function

    '   --- End of LICENSE AGREEMENT ---

    Private Sub Main_Closing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close started by the user asks for confirmation. Other close reasons go
        ' straight to EndPinpoint.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not ConfirmExitWithUnexportedDrawings() Then
            e.Cancel = True
            Exit Sub
        End If

        EndPinpoint()
    End Sub

    ''' <summary>
    ''' Shuts down in this order: stop activity, disconnect links, persist state, stop services,
    ''' free graphics, then hide windows. It finishes with End, which stops the process at once
    ''' without running further form closing or Dispose calls, so everything to be kept must be
    ''' saved before that line.
    ''' </summary>
    Private Sub EndPinpoint()

        '   Lines which terminate the program...

        _watchdogTimer?.Stop()

        DisposeBeaconSchedules()

        ' Each TNC is disconnected only when it is not already disconnected, but it is always
        ' disposed.
        For Each tnc As TncConnection In Tncs
            If tnc.State <> TncState.Off Then
                tnc.Disconnect()
            End If
            tnc.Dispose()
        Next

        ' APRS-IS and GPS are disconnected only when their shared connected flags are set.
        If _APRSISConnected = True Then DisconnectAPRSIS()
        If _gpsConnected = True Then disconnectGPS(False)

        ' All saves run before the services and windows are torn down.
        saveWindows()
        saveMapPosition()
        SaveAPRSObjects()
        GisImportStartupService.SaveCurrentImports()
        MessageStore.Save()
        PacketFilterService.Save()
        PacketFilterService.SavePresets()
        BlocklistService.SaveIfChanged()
        StopLocalWeather()
        ShutdownAuthorMessages()
        StopPeriodicUpdateCheck()

        functions.Log("Graceful shutdown of PinPoint")

        If _adsb IsNot Nothing Then
            _adsb.Dispose()
            _adsb = Nothing
        End If
        StopIss()

        ' The font and sprite sheets are released here because End does not dispose them.
        _tooltipFont?.Dispose()
        functions.DisposeSpriteSheets()
        HideAllWindowsForShutdown()

        End
    End Sub

    ''' <summary>
    ''' Hides every other live form and then this one, so the whole program disappears from
    ''' screen before End runs.
    ''' </summary>
    Private Sub HideAllWindowsForShutdown()
        Try
            ' Iterates a copied list, not the live OpenForms collection, while forms are being
            ' hidden.
            For Each openForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                If openForm IsNot Me AndAlso Not openForm.IsDisposed Then
                    openForm.Hide()
                End If
            Next
            Hide()
        Catch ex As Exception
            functions.Log("HideAllWindowsForShutdown: " & ex.Message)
        End Try
    End Sub

    Private Sub ZoomOutButton_Click(sender As Object, e As EventArgs) Handles ZoomOutButton.Click
        ' Steps one zoom level per click and never below mapMinZoom; at zoom 2 with a minimum
        ' of 2, a click does nothing.
        If MapControl1.Zoom > My.Settings.mapMinZoom Then MapControl1.Zoom -= 1
    End Sub

    Private Sub ZoomInButton_Click(sender As Object, e As EventArgs) Handles ZoomInButton.Click
        ' Stops at mapMaxZoom the same way on the way in.
        If MapControl1.Zoom < My.Settings.mapMaxZoom Then MapControl1.Zoom += 1
    End Sub

    Private Sub MapControl1_MouseMove(sender As Object, e As MouseEventArgs) Handles MapControl1.MouseMove
        ' The pointer pixel is converted to latitude and longitude. The shared fields keep the
        ' last pointer position and its grid for other code to read.
        _mouseLatitude = MapControl1.FromLocalToLatLng(e.X, e.Y).Lat
        _mouseLongitude = MapControl1.FromLocalToLatLng(e.X, e.Y).Lng
        _mouseGrid = functions.ConvertLatLonToGrid(_mouseLatitude, _mouseLongitude)

        ' The coordinate and grid labels update in every mode. The first active mode then
        ' handles the move and returns, in this order: moving a marker, drawing a track,
        ' measuring distance, drawing an ADS-B area, otherwise the distance readout.
        LatLabel.Text = functions.formatDisplayDegrees(_mouseLatitude, 0)
        LonLabel.Text = functions.formatDisplayDegrees(_mouseLongitude, 1)
        GridLabel.Text = _mouseGrid

        '   Moving a marker?
        If _isMovingMarker AndAlso _movingMarker IsNot Nothing Then
            _movingMarker.Position = New PointLatLng(_mouseLatitude, _mouseLongitude)
            ' Forces a repaint so the dragged marker is drawn at its new position straight
            ' away.
            MapControl1.Invalidate()
            Exit Sub
        End If

        '   Drawing a track?
        If _isDrawingTrack Then
            UpdateTrackRubberBand()
            Exit Sub
        End If

        '   Measure distance
        If _isMeasuringDistance Then
            UpdateMeasureDistance()
            Exit Sub
        End If

        '   Drawing ADSB area?
        If _isDrawingAdsbArea Then
            UpdateAdsbAreaDraw()
            Exit Sub
        End If

        ' Course and distance run from the own station to the pointer. Own altitude is passed
        ' for both ends, so there is no height difference.
        Dim myCourse As Double
        Dim myDistance As Double
        functions.getCourseAndDistance(_myLatitude, _myLongitude, _myAltitude,
                                       _mouseLatitude, _mouseLongitude, _myAltitude, myCourse, myDistance)
        If _metric = False Then
            ' The distance is given to two decimals, so 3.456 shows as 3.46 miles; the course
            ' is shown unformatted.
            MarkerLabel.Text = "Distance:    " & myDistance.ToString("###0.00") & " miles at " & myCourse.ToString & "°"
        Else
            ' The result arrives in miles and is converted only in metric mode; 10 miles shows
            ' as about 16.09 km.
            myDistance = functions.convertMilesToKilometers(myDistance)
            MarkerLabel.Text = "Distance:    " & Math.Round(myDistance, 2).ToString("###0.00") & " km at " & myCourse.ToString & "°"
        End If
    End Sub

#End Region

#Region "Variables"

#End Region

#Region "Form Components"

#End Region


End Class
