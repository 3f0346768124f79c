''' <summary>
''' Reader for the notes from the author. The list shows every visible note, unread ones in
''' bold; opening a note marks it read. "Mark All Read" marks the rest, and for the preview author a
''' Preview button fetches the draft file now. A note's link opens in the browser. The window
''' reopens where it was left (authorMessagesWindowLocation/Size).
''' </summary>
Public Class AuthorMessagesForm
    Private ReadOnly _service As AuthorMessageService
    Private _messages As New List(Of AuthorMessageView)
    ''' <summary>Set while the list is refilled, so the selection made then marks nothing read.</summary>
    Private _isFilling As Boolean

    Public Sub New(service As AuthorMessageService)
        _service = service
        Text = "Notes from Alex"
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = True
        Size = New Size(760, 460)
        MinimumSize = New Size(520, 300)
        WindowPlacementHelpers.TryRestoreWindowPlacement(Me, My.Settings.authorMessagesWindowLocation, My.Settings.authorMessagesWindowSize)

        _list.View = View.Details
        _list.FullRowSelect = True
        _list.HideSelection = False
        _list.MultiSelect = False
        _list.HeaderStyle = ColumnHeaderStyle.Nonclickable
        _list.Columns.Add("Note", 170)
        _list.Columns.Add("Date", 80)
        _list.Dock = DockStyle.Left
        _list.Width = 260
        AddHandler _list.SelectedIndexChanged, AddressOf OnSelectedNoteChanged
        _boldFont = New Font(_list.Font, FontStyle.Bold)

        _titleLabel.Dock = DockStyle.Top
        _titleLabel.Height = 28
        _titleLabel.Font = New Font(Font.FontFamily, 11.0F, FontStyle.Bold)
        _titleLabel.AutoEllipsis = True
        _infoLabel.Dock = DockStyle.Top
        _infoLabel.Height = 20
        _infoLabel.ForeColor = Color.DimGray
        _bodyBox.Dock = DockStyle.Fill
        _bodyBox.Multiline = True
        _bodyBox.ReadOnly = True
        _bodyBox.ScrollBars = ScrollBars.Vertical
        _bodyBox.BackColor = SystemColors.Window
        _linkButton.Dock = DockStyle.Bottom
        _linkButton.Height = 30
        AddHandler _linkButton.Click, AddressOf OnLinkClick
        Dim readerPanel As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(8, 4, 4, 4)}
        readerPanel.Controls.AddRange({_bodyBox, _linkButton, _infoLabel, _titleLabel})

        Dim buttonPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(4)}
        Dim closeButton As New Button With {.Text = "Close", .Size = New Size(90, 28)}
        AddHandler closeButton.Click, Sub() Close()
        _markAllButton.Text = "Mark All Read"
        _markAllButton.Size = New Size(120, 28)
        AddHandler _markAllButton.Click, Sub()
                                             _service.MarkAllRead()
                                             RefreshMessages()
                                         End Sub
        ' Only the preview author gets the button that fetches the draft notes now; the list
        ' refreshes when they arrive.
        _previewButton.Text = "Preview"
        _previewButton.Size = New Size(90, 28)
        _previewButton.Visible = _service.IsPreviewAuthor
        AddHandler _previewButton.Click, Sub() _service.RequestCheckNow()
        buttonPanel.Controls.AddRange({closeButton, _markAllButton, _previewButton})

        Controls.Add(readerPanel)
        Controls.Add(_list)
        Controls.Add(buttonPanel)
        CancelButton = closeButton
    End Sub

    ''' <summary>Reloads the visible notes, keeping the note that was open.</summary>
    Public Sub RefreshMessages()
        Dim openId As String = SelectedMessage()?.Id
        _messages = _service.GetVisibleMessages()
        _isFilling = True
        _list.BeginUpdate()
        _list.Items.Clear()
        For Each message In _messages
            Dim title As String = If(message.IsPreview, "[PREVIEW] ", "") & message.Title
            Dim item As New ListViewItem({title, message.PublishedDate.ToShortDateString()}) With {.Tag = message}
            If message.IsUnread Then item.Font = _boldFont
            If message.IsImportant Then item.ForeColor = Color.Firebrick
            _list.Items.Add(item)
            If message.Id = openId Then item.Selected = True
        Next
        _list.EndUpdate()
        _isFilling = False
        _markAllButton.Enabled = _messages.Any(Function(m) m.IsUnread)
        ShowMessage(SelectedMessage())
    End Sub

    ''' <summary>Opens the first unread note, or the first note when all are read.</summary>
    Public Sub SelectFirstUnread()
        If _list.Items.Count = 0 Then Exit Sub
        Dim index As Integer = Math.Max(0, _messages.FindIndex(Function(m) m.IsUnread))
        _list.SelectedItems.Clear()
        _list.Items(index).Selected = True
        _list.Items(index).EnsureVisible()
    End Sub

    Friend Sub SaveWindowPlacement()
        Try
            ' Only a Normal window's bounds are stored.
            If WindowState <> FormWindowState.Normal Then Exit Sub
            My.Settings.authorMessagesWindowLocation = Location
            My.Settings.authorMessagesWindowSize = Size
        Catch ex As Exception
            functions.Log("AuthorMessagesForm.SaveWindowPlacement: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        SaveWindowPlacement()
        MyBase.OnFormClosing(e)
    End Sub

    Private Function SelectedMessage() As AuthorMessageView
        Return If(_list.SelectedItems.Count = 0, Nothing, CType(_list.SelectedItems(0).Tag, AuthorMessageView))
    End Function

    Private Sub OnSelectedNoteChanged(sender As Object, e As EventArgs)
        If _isFilling Then Exit Sub
        Dim message As AuthorMessageView = SelectedMessage()
        ShowMessage(message)
        If message Is Nothing OrElse Not message.IsUnread Then Exit Sub
        _service.MarkRead(message.Id)
        _list.SelectedItems(0).Font = _list.Font
        _markAllButton.Enabled = _service.GetUnreadCount() > 0
    End Sub

    Private Sub ShowMessage(message As AuthorMessageView)
        _titleLabel.Text = If(message Is Nothing, If(_messages.Count = 0, "No notes", ""), message.Title)
        _infoLabel.Text = If(message Is Nothing, "", message.PublishedDate.ToLongDateString() &
                             If(String.IsNullOrEmpty(message.Category), "", "  ·  " & message.Category))
        ' A preview note shows the author what users would see of it first.
        _bodyBox.Text = If(message Is Nothing, "", If(message.IsPreview AndAlso message.PreviewNotes <> "",
                           "PREVIEW" & vbCrLf & message.PreviewNotes & vbCrLf & vbCrLf, "") & message.Body)
        _linkButton.Visible = message IsNot Nothing AndAlso message.LinkUrl IsNot Nothing
        If _linkButton.Visible Then _linkButton.Text = message.LinkText
    End Sub

    Private Sub OnLinkClick(sender As Object, e As EventArgs)
        Dim message As AuthorMessageView = SelectedMessage()
        If message Is Nothing OrElse message.LinkUrl Is Nothing Then Exit Sub
        Try
            Process.Start(message.LinkUrl.AbsoluteUri)
        Catch ex As Exception
            functions.Log("AuthorMessagesForm: could not open link: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The status bar icon: a note sheet in the status bar's text colour, with a yellow badge
    ''' holding the unread count ("9+" above nine) when there is anything unread.
    ''' </summary>
    Public Shared Function CreateStatusIcon(unreadCount As Integer, dpiScale As Single, foreColor As Color) As Bitmap
        Dim side As Integer = CInt(Math.Round(16 * Math.Max(1.0F, dpiScale)))
        Dim scale As Single = side / 16.0F
        Dim icon As New Bitmap(side, side)
        Using g As Graphics = Graphics.FromImage(icon)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using pen As New Pen(foreColor, Math.Max(1.0F, scale))
                g.DrawRectangle(pen, 2 * scale, 1 * scale, 10 * scale, 13 * scale)
                For Each lineY As Single In {5.0F, 8.0F, 11.0F}
                    g.DrawLine(pen, 4 * scale, lineY * scale, 10 * scale, lineY * scale)
                Next
            End Using
            If unreadCount > 0 Then
                Dim badge As New RectangleF(7 * scale, 0, 9 * scale, 9 * scale)
                g.FillEllipse(Brushes.Gold, badge)
                Using font As New Font("Arial", 5.5F * scale, FontStyle.Bold, GraphicsUnit.Pixel),
                      format As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                    g.DrawString(If(unreadCount > 9, "9+", unreadCount.ToString()), font, Brushes.Black, badge, format)
                End Using
            End If
        End Using
        Return icon
    End Function
End Class
