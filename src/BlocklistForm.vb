Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The block list window. It lists every blocked station with when it was
''' added, how many of its messages have been blocked, and when it was last
''' blocked. From here entries can be added, edited and removed.
''' <para>
''' The list is refreshed while the window is open by listening to
''' <see cref="BlocklistService.Changed"/>.
''' </para>
''' </summary>
Public Class BlocklistForm

    ' column widths, scaled with the window DPI
    Private Const CallsignColumnWidth As Integer = 100
    Private Const ScopeColumnWidth As Integer = 100
    Private Const AddedColumnWidth As Integer = 90
    Private Const CountColumnWidth As Integer = 65
    Private Const LastColumnWidth As Integer = 125
    Private Const NoteColumnWidth As Integer = 180

    ' height of the list, scaled with the window DPI
    Private Const ListHeight As Integer = 260

    ' outer padding of the window, scaled with the window DPI
    Private Const OuterPadding As Integer = 12

    ' true if a refresh of the list is waiting to happen on the window thread
    Private _isRefreshPending As Boolean = False

    ''' <summary>
    ''' Constructor. Builds the window, restores its saved position and size
    ''' and fills the list.
    ''' </summary>
    Public Sub New()

        Text = "APRS Messaging Block List"
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Font = SystemFonts.MessageBoxFont
        Icon = My.Forms.Main.Icon

        ' BuildLayout has to run before the placement restore and the first refresh. It sets
        ' ClientSize and MinimumSize, which a restored size may then override, and it creates the
        ' columns that RefreshList fills.
        BuildLayout()

        ' restore the saved position and size
        WindowPlacementHelpers.TryRestoreWindowPlacement(Me,
            My.Settings.blocklistWindowLocation, My.Settings.blocklistWindowSize)

        ' pick up changes to the block list while this window is open
        AddHandler BlocklistService.Changed, AddressOf OnBlocklistChanged
        ' Fills the list once now. After this, the list is refreshed only through
        ' OnBlocklistChanged.
        RefreshList()

    End Sub

#Region "Layout"

    ''' <summary>
    ''' Converts a length measured at 96 dpi into device pixels. For example, 100 at 144 dpi gives
    ''' 150. A DeviceDpi of 0 falls back to 96, which leaves the value unchanged.
    ''' </summary>
    Private Function ScaleForDpi(value As Integer) As Integer
        Dim dpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)
        Return CInt(value * dpi / 96.0)
    End Function

    Private Sub BuildLayout()

        ' the width of the content
        Dim colWidth As Integer = 660

        ' The intro label and the button row take their natural height (AutoSize), and the list
        ' row takes all the remaining height (Percent 100), so resizing the window only stretches
        ' the list.
        Dim rootTable As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(OuterPadding)
        }
        rootTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        rootTable.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        rootTable.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        ' introduction text, and heads up that the map is unaffected
        rootTable.Controls.Add(New Label With {
            .Text = "Messages, bulletins and ANSRVR group chat from these call signs are ignored: nothing is shown, no sound plays and no ACK is sent. Their positions still appear on the map, which is handled by the Packet Filter (Map > Packet Filter).",
            .AutoSize = True,
            .UseMnemonic = False,
            .MaximumSize = New Size(ScaleForDpi(colWidth), 0),
            .Margin = New Padding(0, 0, 0, ScaleForDpi(8))
        }, 0, 0)

        ' main table
        _list.View = View.Details
        _list.FullRowSelect = True
        ' With HideSelection off, the selected rows stay highlighted while focus is on a button or
        ' a message box.
        _list.HideSelection = False
        _list.Dock = DockStyle.Fill
        _list.Columns.Add("Call sign", ScaleForDpi(CallsignColumnWidth))
        _list.Columns.Add("Applies to", ScaleForDpi(ScopeColumnWidth))
        _list.Columns.Add("Added", ScaleForDpi(AddedColumnWidth))
        ' The count column is right aligned so that numbers of different lengths line up by their
        ' last digit.
        _list.Columns.Add("Blocked", ScaleForDpi(CountColumnWidth), HorizontalAlignment.Right)
        _list.Columns.Add("Last blocked", ScaleForDpi(LastColumnWidth))
        _list.Columns.Add("Note", ScaleForDpi(NoteColumnWidth))
        ' Edit and Remove are enabled or disabled from the selection count each time the selection
        ' changes.
        AddHandler _list.SelectedIndexChanged, Sub(s, e) UpdateButtons()
        ' ItemActivate rather than DoubleClick so Enter and a double click both edit
        AddHandler _list.ItemActivate, Sub(s, e) EditSelected()
        AddHandler _list.KeyDown, AddressOf OnListKeyDown
        rootTable.Controls.Add(_list, 0, 1)

        ' buttons, left aligned along the bottom
        _addButton.Text = "Add..."
        _addButton.AutoSize = True
        ' Passes Nothing as the entry, where EditSelected passes the selected one. Nothing here
        ' refreshes the list directly, so the list depends on OnBlocklistChanged to show the
        ' result.
        AddHandler _addButton.Click, Sub(s, e) BlocklistActions.AddOrEditEntry(Me, Nothing)
        _editButton.Text = "Edit..."
        _editButton.AutoSize = True
        AddHandler _editButton.Click, Sub(s, e) EditSelected()
        _removeButton.Text = "Remove"
        _removeButton.AutoSize = True
        AddHandler _removeButton.Click, Sub(s, e) RemoveSelected()
        _closeButton.Text = "Close"
        _closeButton.AutoSize = True
        AddHandler _closeButton.Click, Sub(s, e) Close()

        ' the button row
        Dim buttonsPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .WrapContents = False,
            .Margin = New Padding(0, ScaleForDpi(8), 0, 0)
        }
        ' The buttons appear left to right in the order they are added, with Close last.
        buttonsPanel.Controls.AddRange({_addButton, _editButton, _removeButton, _closeButton})
        rootTable.Controls.Add(buttonsPanel, 0, 2)

        ' empty-list message, just below the header
        _emptyLabel.Text = "No stations are currently blocked."
        _emptyLabel.AutoSize = True
        _emptyLabel.ForeColor = SystemColors.GrayText
        ' The label is a child of the ListView, not of the table, so it is drawn inside the list
        ' just below the column header. Its offset is (8, 30) at 96 dpi.
        _emptyLabel.Location = New Point(ScaleForDpi(8), ScaleForDpi(30))
        _list.Controls.Add(_emptyLabel)

        Controls.Add(rootTable)

        ' set the size of the window
        ClientSize = New Size(ScaleForDpi(colWidth + 24 + 24), ScaleForDpi(380))
        ' This keeps the window from being shrunk until the list and buttons no longer fit.
        MinimumSize = New Size(ScaleForDpi(440), ScaleForDpi(280))

        ' so Escape closes the window
        CancelButton = _closeButton

    End Sub

#End Region

#Region "The list"

    ' the list changed
    Private Sub OnBlocklistChanged(sender As Object, e As EventArgs)

        ' Changed may be raised on another thread and several times in a row. The flag folds a
        ' burst of changes into one queued refresh. A disposed window, or one without a handle,
        ' cannot BeginInvoke, so the change is dropped.
        Try
            If _isRefreshPending OrElse IsDisposed OrElse Not IsHandleCreated Then
                Exit Sub
            End If
            ' The flag is set before queuing, so changes that arrive before RefreshList runs are
            ' ignored. RefreshList clears the flag.
            _isRefreshPending = True
            BeginInvoke(DirectCast(AddressOf RefreshList, Action))
        Catch ex As Exception
            ' If BeginInvoke throws, the flag is reset so that a later change can still queue a
            ' refresh.
            _isRefreshPending = False
            Log("!!BlocklistForm.OnBlocklistChanged: " & ex.Message)
        End Try

    End Sub

    ' the list is refreshed from the latest blocklist values,
    ' keeping the selection (tries to) where it is
    Private Sub RefreshList()

        ' The flag is cleared first, so a change raised while this refresh runs queues another
        ' refresh instead of being lost.
        _isRefreshPending = False
        Try
            If IsDisposed Then Exit Sub

            ' The selection's keys are captured before Items.Clear, because the rows and their Tag
            ' entries are all re-created below.
            Dim selectedKeys As New HashSet(Of String)(
                GetSelectedEntries().Select(Function(entry) GetKey(entry)))

            ' BeginUpdate stops repainting while every row is rebuilt. The Finally makes sure
            ' EndUpdate runs even if an entry throws.
            _list.BeginUpdate()
            Try
                _list.Items.Clear()
                For Each entry As BlocklistEntry In BlocklistService.GetEntries()
                    Dim item As New ListViewItem(entry.Callsign) With {
                        .Tag = entry
                    }
                    item.SubItems.Add(If(entry.IsAllSsids, "All SSIDs", "This station"))
                    ' "d" is the short date and "g" is the short date and time, both in the
                    ' current culture.
                    item.SubItems.Add(entry.AddedAt.ToString("d"))
                    item.SubItems.Add(entry.HitCount.ToString)
                    item.SubItems.Add(If(entry.LastBlockedAt IsNot Nothing, entry.LastBlockedAt.Value.ToString("g"), "Never"))
                    item.SubItems.Add(entry.Note)
                    _list.Items.Add(item)
                    ' A row is reselected when its key matches one that was selected before the
                    ' refresh. A removed entry simply drops out of the selection.
                    If selectedKeys.Contains(GetKey(entry)) Then item.Selected = True
                Next entry
            Finally
                _list.EndUpdate()
            End Try

            ' The grey "no stations" label shows only when the list has no rows.
            _emptyLabel.Visible = (_list.Items.Count = 0)
            ' Rebuilding can change the selection without the buttons noticing, so their enabled
            ' state is set here explicitly.
            UpdateButtons()

        Catch ex As Exception
            Log("!!BlocklistForm.RefreshList: " & ex.Message)
        End Try

    End Sub

    ' a stable identity for a row, so the selection survives reordering and
    ' value changes, even though the list objects are re-created each refresh
    Private Shared Function GetKey(entry As BlocklistEntry) As String
        ' An exact entry for N0CALL-7 gives "N0CALL-7", while an all-SSIDs entry for N0CALL gives
        ' "N0CALL*". This keeps an exact entry and an all-SSIDs entry with the same call sign
        ' apart.
        Return entry.Callsign & If(entry.IsAllSsids, "*", String.Empty)
    End Function

    Private Function GetSelectedEntries() As List(Of BlocklistEntry)
        ' Each row's Tag holds the BlocklistEntry it was built from in RefreshList.
        Return _list.SelectedItems.Cast(Of ListViewItem).Select(Function(item) DirectCast(item.Tag, BlocklistEntry)).ToList()
    End Function

    Private Sub UpdateButtons()
        ' Edit needs exactly one selected row; Remove accepts one or more.
        _editButton.Enabled = (_list.SelectedItems.Count = 1)
        _removeButton.Enabled = (_list.SelectedItems.Count > 0)
    End Sub

    Private Sub OnListKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Delete Then
            ' The key is marked as handled so the ListView does no further processing of Delete.
            e.Handled = True
            RemoveSelected()
        End If
    End Sub

    Private Sub EditSelected()
        Dim entries As List(Of BlocklistEntry) = GetSelectedEntries()
        ' ItemActivate can fire with several rows selected. In that case nothing is edited.
        If entries.Count = 1 Then BlocklistActions.AddOrEditEntry(Me, entries(0))
    End Sub

    Private Sub RemoveSelected()

        Try
            Dim entries As List(Of BlocklistEntry) = GetSelectedEntries()
            If entries.Count = 0 Then Exit Sub

            ' The question names the call sign for a single entry and gives a count otherwise, for
            ' example "Remove these 3 entries…".
            Dim question As String = If(entries.Count = 1,
                "Remove " & entries(0).Callsign & " from the block list? You will receive its messages again.",
                "Remove these " & entries.Count & " entries from the block list? You will receive their messages again.")
            ' Any answer other than Yes leaves the block list untouched.
            If MessageBox.Show(Me, question, "Block List", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Exit Sub
            End If

            ' The result of Remove is handed to ReportSaveResult. The list itself refreshes
            ' through the Changed event.
            BlocklistActions.ReportSaveResult(Me, BlocklistService.Remove(entries))

        Catch ex As Exception
            Log("!!BlocklistForm.RemoveSelected: " & ex.Message)
            ' A failure is logged and shown to the user, and the window stays open.
            MessageBox.Show(Me, "The entries could not be removed: " & ex.Message, "Block List",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

#End Region

#Region "Window position and sizing"

    ''' <summary>
    ''' Save the window position and size when the window is in its normal state
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As Global.System.Windows.Forms.FormClosingEventArgs)

        Try
            ' Only the normal state is saved, so the bounds of a minimized or maximized window are
            ' never stored as its restore position.
            If WindowState = FormWindowState.Normal Then
                My.Settings.blocklistWindowLocation = Location
                My.Settings.blocklistWindowSize = Size
                My.Settings.Save()
            End If
        Catch ex As Exception
            Log("BlocklistForm: could not save the window position: " & ex.Message)
        End Try

        ' The base handler runs even if saving failed, because the exception is caught above.
        MyBase.OnFormClosing(e)

    End Sub

    ''' <summary>
    ''' Unsubscribe from updates to the blocklist when the window closes
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Changed is a Shared event, so without this the closed window would stay referenced and
        ' keep receiving change notifications.
        RemoveHandler BlocklistService.Changed, AddressOf OnBlocklistChanged
        MyBase.OnFormClosed(e)
    End Sub

#End Region

End Class
