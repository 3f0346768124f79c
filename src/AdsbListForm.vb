Imports System.ComponentModel

''' <summary>
''' Keeps an on-screen table of the aircraft in the latest ADS-B snapshot, along with a list of
''' pinned and muted entries. The owner calls UpdateAircraft repeatedly. Each call updates or
''' inserts DataTable rows keyed by hex, deletes rows missing from the snapshot, and rebuilds a
''' hex-to-aircraft dictionary. The selection, double-click and context-menu handlers use that
''' dictionary to turn a grid row back into an aircraft object. The form never acts on an aircraft
''' itself: it raises events for the owner, and it learns each aircraft's marks through the
''' FlagsProvider delegate. When the user closes the window, it is hidden instead of closed, and its
''' placement is saved.
''' </summary>
Public Class AdsbListForm

    ''' <summary>
    ''' Altitude in metres is feet divided by this value, e.g. 35000 ft / 3.28084 ≈ 10668 m.
    ''' </summary>
    Private Const FeetPerMeter As Double = 3.28084
    ''' <summary>
    ''' Speed in km/h is knots multiplied by this value, e.g. 450 kt × 1.852 = 833.4, stored as 833.
    ''' </summary>
    Private Const KilometersPerHourPerKnot As Double = 1.852

    ''' <summary>
    ''' Each constant is used as the DataTable column name and as the grid column's DataPropertyName
    ''' and Name, so UpdateAircraft can reach a grid column through the same constant.
    ''' </summary>
    Private Const ColumnHex As String = "Hex"
    Private Const ColumnCallsign As String = "Callsign"
    Private Const ColumnType As String = "Type"
    Private Const ColumnRegistration As String = "Registration"
    Private Const ColumnOperator As String = "Operator"
    Private Const ColumnAltitude As String = "Altitude"
    Private Const ColumnSpeed As String = "Speed"
    Private Const ColumnSquawk As String = "Squawk"
    Private Const ColumnAge As String = "AgeSeconds"
    Private Const ColumnSource As String = "Source"
    Private Const ColumnMarks As String = "Marks"

    Public Event CenterRequested(aircraft As AdsbAircraft)
    Public Event DetailsRequested(aircraft As AdsbAircraft)
    Public Event ActionRequested(aircraft As AdsbAircraft, action As AdsbAircraftAction)
    Public Event ForgetRequested(hex As String)

    ''' <summary>
    ''' Queried once per aircraft on every update and again each time the menu opens; when it is
    ''' Nothing, the Marked column stays empty and the menu treats every flag as unset.
    ''' </summary>
    Public Property FlagsProvider As Func(Of String, AdsbAircraftFlags)

    ''' <summary>
    ''' Holds one row per hex address; the hex column is the primary key, so Rows.Find can locate an
    ''' existing aircraft.
    ''' </summary>
    Private ReadOnly _table As New DataTable("Aircraft")
    Private ReadOnly _view As DataView
    ''' <summary>
    ''' Rebuilt from scratch on every update and emptied on disconnect, so it only resolves aircraft
    ''' from the latest snapshot.
    ''' </summary>
    Private ReadOnly _aircraftByHex As New Dictionary(Of String, AdsbAircraft)(StringComparer.Ordinal)
    Private _windowIcon As Icon

    Public Sub New()
        Text = "Aircraft"
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = True
        Size = New Size(1020, 480)
        MinimumSize = New Size(640, 300)

        ' The same two settings are written back by SaveWindowPlacement.
        WindowPlacementHelpers.TryRestoreWindowPlacement(Me,
            My.Settings.aircraftListWindowLocation,
            My.Settings.aircraftListWindowSize)

        SetWindowIcon()

        _table.Columns.Add(ColumnHex, GetType(String))
        _table.Columns.Add(ColumnCallsign, GetType(String))
        _table.Columns.Add(ColumnType, GetType(String))
        _table.Columns.Add(ColumnRegistration, GetType(String))
        _table.Columns.Add(ColumnOperator, GetType(String))
        ' Altitude, speed and age are Integer columns, so sorting them is numeric and an unknown
        ' value can be left as DBNull.
        _table.Columns.Add(ColumnAltitude, GetType(Integer))
        _table.Columns.Add(ColumnSpeed, GetType(Integer))
        _table.Columns.Add(ColumnSquawk, GetType(String))
        _table.Columns.Add(ColumnAge, GetType(Integer))
        _table.Columns.Add(ColumnSource, GetType(String))
        _table.Columns.Add(ColumnMarks, GetType(String))
        _table.PrimaryKey = New DataColumn() {_table.Columns(ColumnHex)}

        ' The grid binds to this view and not to the table, so clicking a column header re-sorts
        ' the view, with callsign order as the start.
        _view = New DataView(_table) With {.Sort = ColumnCallsign & " ASC"}

        BuildAircraftTab()

        BuildStoredTab()

        _statusLabel.Dock = DockStyle.Bottom
        _statusLabel.Height = 24
        _statusLabel.TextAlign = ContentAlignment.MiddleLeft
        _statusLabel.Padding = New Padding(8, 0, 0, 0)
        _statusLabel.AutoEllipsis = True
        _statusLabel.ForeColor = Color.DimGray

        _tabs.Dock = DockStyle.Fill
        Controls.Add(_tabs)
        Controls.Add(_statusLabel)

        ' The table starts empty and the status line shows the off message until the first
        ' UpdateAircraft call.
        SetDisconnected()
    End Sub

    Private Sub SetWindowIcon()
        Try
            ' The icon is kept in a field so Dispose can release it; if extraction fails, the form
            ' keeps its default icon and the failure is only logged.
            _windowIcon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If _windowIcon IsNot Nothing Then
                Icon = _windowIcon
            End If
        Catch ex As Exception
            functions.Log("AdsbListForm: could not set the window icon: " & ex.Message)
        End Try
    End Sub

    Private Sub BuildAircraftTab()
        Dim page As New TabPage("On the map")

        ConfigureGrid(_grid)
        ' Turning off auto-generation keeps the Hex key column out of the visible grid.
        _grid.AutoGenerateColumns = False
        AddTextColumn(_grid, "Aircraft", ColumnCallsign, 110)
        AddTextColumn(_grid, ColumnType, ColumnType, 60)
        AddTextColumn(_grid, ColumnRegistration, ColumnRegistration, 90)
        AddTextColumn(_grid, ColumnOperator, ColumnOperator, 180)
        AddTextColumn(_grid, ColumnAltitude, ColumnAltitude, 80, DataGridViewContentAlignment.MiddleRight)
        AddTextColumn(_grid, ColumnSpeed, ColumnSpeed, 70, DataGridViewContentAlignment.MiddleRight)
        AddTextColumn(_grid, ColumnSquawk, ColumnSquawk, 60)
        AddTextColumn(_grid, "Age (s)", ColumnAge, 60, DataGridViewContentAlignment.MiddleRight)
        AddTextColumn(_grid, ColumnSource, ColumnSource, 100)
        AddTextColumn(_grid, "Marked", ColumnMarks, 140)
        _grid.DataSource = _view
        AddHandler _grid.CellDoubleClick, AddressOf OnGridCellDoubleClick
        AddHandler _grid.MouseDown, AddressOf OnGridMouseDown
        AddHandler _contextMenu.Opening, AddressOf OnContextMenuOpening
        ' OnGridMouseDown selects the right-clicked row before this menu's Opening event runs, so
        ' the menu acts on the row under the pointer.
        _grid.ContextMenuStrip = _contextMenu

        page.Controls.Add(_grid)
        _tabs.TabPages.Add(page)
    End Sub

    Private Sub BuildStoredTab()
        Dim page As New TabPage("Pinned and muted")

        ConfigureGrid(_storedGrid)
        ' The stored grid is unbound; it shows the hex in upper case while the row Tag keeps the
        ' hex exactly as received.
        _storedGrid.Columns.Add("Kind", "List")
        _storedGrid.Columns.Add("Aircraft", "Aircraft")
        _storedGrid.Columns.Add(ColumnHex, "ICAO address")
        _storedGrid.Columns(0).Width = 80
        _storedGrid.Columns(1).Width = 300
        _storedGrid.Columns(2).Width = 110

        _removeStoredButton.Text = "Remove from list"
        _removeStoredButton.Dock = DockStyle.Bottom
        _removeStoredButton.Height = 32
        AddHandler _removeStoredButton.Click, AddressOf OnRemoveStoredClick

        Dim help As New Label()
        help.Text = "Pinned aircraft are always shown on the map. Muted aircraft are never shown. Select a row and remove it to go back to normal."
        help.Dock = DockStyle.Top
        help.Height = 34
        help.ForeColor = Color.DimGray
        help.Padding = New Padding(4, 6, 4, 0)

        ' The Fill grid is added first, so the docked button and label added after it claim their
        ' edges and the grid takes the space that is left.
        page.Controls.Add(_storedGrid)
        page.Controls.Add(_removeStoredButton)
        page.Controls.Add(help)
        _tabs.TabPages.Add(page)
    End Sub

    Private Shared Sub ConfigureGrid(grid As DataGridView)
        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.AllowUserToResizeRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.BackgroundColor = SystemColors.Window
        grid.BorderStyle = BorderStyle.None
    End Sub

    Private Shared Sub AddTextColumn(grid As DataGridView, header As String, dataName As String, width As Integer,
                                     Optional alignment As DataGridViewContentAlignment = DataGridViewContentAlignment.MiddleLeft)
        Dim column As New DataGridViewTextBoxColumn() With {
            .HeaderText = header,
            .DataPropertyName = dataName,
            .Name = dataName,
            .Width = width,
            .SortMode = DataGridViewColumnSortMode.Automatic
        }
        column.DefaultCellStyle.Alignment = alignment
        grid.Columns.Add(column)
    End Sub

    ''' <summary>
    ''' Headers and values are converted again on every call, so switching units takes effect on the
    ''' next snapshot with no separate refresh.
    ''' </summary>
    Public Sub UpdateAircraft(aircraftList As IEnumerable(Of AdsbAircraft), isMetric As Boolean, sourceSummaries As IEnumerable(Of String))
        _grid.Columns(ColumnAltitude).HeaderText = If(isMetric, "Altitude (m)", "Altitude (ft)")
        _grid.Columns(ColumnSpeed).HeaderText = If(isMetric, "Speed (km/h)", "Speed (kt)")

        Dim utcNow = Date.UtcNow
        Dim seenHex As New HashSet(Of String)(StringComparer.Ordinal)
        _aircraftByHex.Clear()

        For Each aircraft In aircraftList
            seenHex.Add(aircraft.Hex)
            _aircraftByHex(aircraft.Hex) = aircraft

            ' An aircraft that is already listed keeps its row and only its fields are
            ' overwritten; if the list repeats a hex, the later entry overwrites the same row.
            Dim row = _table.Rows.Find(aircraft.Hex)
            Dim isNewRow = row Is Nothing
            If isNewRow Then
                row = _table.NewRow()
                row(ColumnHex) = aircraft.Hex
            End If

            row(ColumnCallsign) = aircraft.DisplayName
            row(ColumnType) = aircraft.AircraftType
            row(ColumnRegistration) = aircraft.Registration
            row(ColumnOperator) = aircraft.OperatorName
            ' Left blank for aircraft on the ground or with no altitude; in imperial units the
            ' feet value is stored unconverted.
            row(ColumnAltitude) = If(Not aircraft.IsOnGround AndAlso aircraft.AltitudeFeet.HasValue,
                                     If(Not isMetric, aircraft.AltitudeFeet.Value, CInt(aircraft.AltitudeFeet.Value / FeetPerMeter)),
                                     DirectCast(DBNull.Value, Object))
            ' CInt rounds to the nearest whole number, and exact halves go to the even neighbour.
            row(ColumnSpeed) = If(aircraft.GroundSpeedKnots.HasValue,
                                  If(Not isMetric, CInt(aircraft.GroundSpeedKnots.Value), CInt(aircraft.GroundSpeedKnots.Value * KilometersPerHourPerKnot)),
                                  DirectCast(DBNull.Value, Object))
            row(ColumnSquawk) = aircraft.Squawk
            ' Every row is measured against the one utcNow captured above, so the ages in a
            ' snapshot are consistent with each other.
            row(ColumnAge) = CInt(aircraft.GetPositionAgeSeconds(utcNow))
            ' The band is added after a single space only when it is non-empty, e.g. source "X"
            ' with band "Y" gives "X Y", and with an empty band just "X".
            row(ColumnSource) = aircraft.SourceName & If(aircraft.Band.Length > 0, " " & aircraft.Band, String.Empty)
            row(ColumnMarks) = DescribeFlags(aircraft.Hex)

            ' A new row joins the table only after all its fields are set.
            If isNewRow Then
                _table.Rows.Add(row)
            End If
        Next

        ' Stale rows are collected first and removed afterwards, because removing rows while
        ' enumerating _table.Rows would break the enumeration.
        Dim staleRows As New List(Of DataRow)
        For Each row As DataRow In _table.Rows
            If Not seenHex.Contains(CStr(row(ColumnHex))) Then
                staleRows.Add(row)
            End If
        Next
        For Each row In staleRows
            _table.Rows.Remove(row)
        Next

        ' The "no aircraft" prefix appears only when the snapshot was empty; the source summaries
        ' are always appended.
        _statusLabel.Text = (If(_aircraftByHex.Count = 0, "No aircraft on the map right now.  ", String.Empty)) &
            String.Join("   |   ", sourceSummaries)
    End Sub

    ''' <summary>
    ''' Emptying the dictionary too means the double-click and menu handlers find no aircraft until
    ''' the next update.
    ''' </summary>
    Public Sub SetDisconnected()
        _table.Rows.Clear()
        _aircraftByHex.Clear()
        _statusLabel.Text = "ADS-B is off. Turn it on with Tools > Connect ADSB."
    End Sub

    Public Sub ShowStoredEntries(entries As IEnumerable(Of AdsbListEntry))
        _storedGrid.Rows.Clear()
        For Each entry In entries
            Dim rowIndex = _storedGrid.Rows.Add(If(entry.IsMuted, "Muted", "Pinned"), entry.Description, entry.Hex.ToUpperInvariant())
            _storedGrid.Rows(rowIndex).Tag = entry.Hex
        Next
    End Sub

    ''' <summary>
    ''' Labels always follow the order Tracking, Pinned, APRS; e.g. Tracked plus SendingToAprs gives
    ''' "Tracking, APRS", and no flags gives an empty string.
    ''' </summary>
    Private Function DescribeFlags(hex As String) As String
        Dim provider = _FlagsProvider
        If provider Is Nothing Then Return String.Empty

        Dim flags = provider(hex)
        Dim parts As New List(Of String)
        If (flags And AdsbAircraftFlags.Tracked) <> 0 Then parts.Add("Tracking")
        If (flags And AdsbAircraftFlags.Pinned) <> 0 Then parts.Add("Pinned")
        If (flags And AdsbAircraftFlags.SendingToAprs) <> 0 Then parts.Add("APRS")
        Return String.Join(", ", parts)
    End Function

    ''' <summary>
    ''' Returns Nothing when no row is selected, when the row isn't data-bound, or when its hex is
    ''' missing from the current dictionary.
    ''' </summary>
    Private Function GetSelectedAircraft() As AdsbAircraft
        If _grid.SelectedRows.Count = 0 Then Return Nothing
        Dim view = TryCast(_grid.SelectedRows(0).DataBoundItem, DataRowView)
        If view Is Nothing Then Return Nothing
        Dim aircraft As AdsbAircraft = Nothing
        _aircraftByHex.TryGetValue(CStr(view.Row(ColumnHex)), aircraft)
        Return aircraft
    End Function

    Private Sub OnGridCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Double-clicks on the header row (index -1) are ignored.
        If e.RowIndex < 0 Then Exit Sub
        Dim aircraft = GetSelectedAircraft()
        If aircraft IsNot Nothing Then
            RaiseEvent CenterRequested(aircraft)
        End If
    End Sub

    Private Sub OnGridMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Exit Sub
        Dim hit = _grid.HitTest(e.X, e.Y)
        If hit.RowIndex >= 0 Then
            _grid.ClearSelection()
            _grid.Rows(hit.RowIndex).Selected = True
        End If
    End Sub

    Private Sub OnContextMenuOpening(sender As Object, e As CancelEventArgs)
        ' The menu is rebuilt each time it opens so the toggle labels match the current flags;
        ' with no aircraft selected, opening is cancelled rather than showing an empty menu.
        _contextMenu.Items.Clear()
        Dim aircraft = GetSelectedAircraft()
        If aircraft Is Nothing Then
            e.Cancel = True
            Exit Sub
        End If

        Dim flags As AdsbAircraftFlags = If(_FlagsProvider Is Nothing, AdsbAircraftFlags.None, _FlagsProvider(aircraft.Hex))

        ' Each lambda captures the aircraft found when the menu opened, so a click acts on that
        ' object even if an update arrives in between.
        AddMenuItem("Center on map", Sub() RaiseEvent CenterRequested(aircraft))
        AddMenuItem("Details...", Sub() RaiseEvent DetailsRequested(aircraft))
        _contextMenu.Items.Add(New ToolStripSeparator())
        AddMenuItem(If((flags And AdsbAircraftFlags.Tracked) <> 0, "Stop tracking", "Track (breadcrumbs)"), Sub() RaiseEvent ActionRequested(aircraft, AdsbAircraftAction.ToggleTrack))
        AddMenuItem(If((flags And AdsbAircraftFlags.Pinned) <> 0, "Unpin", "Pin (always show)"), Sub() RaiseEvent ActionRequested(aircraft, AdsbAircraftAction.TogglePin))
        AddMenuItem("Mute (hide)", Sub() RaiseEvent ActionRequested(aircraft, AdsbAircraftAction.ToggleMute))
        _contextMenu.Items.Add(New ToolStripSeparator())
        ' The APRS toggle is offered only when GetNotSendableReason returns Nothing; any other
        ' result gives a disabled item instead.
        If AdsbAprsRelayService.GetNotSendableReason(aircraft) Is Nothing Then
            AddMenuItem(If((flags And AdsbAircraftFlags.SendingToAprs) <> 0, "Stop sending to APRS", "Send to APRS"), Sub() RaiseEvent ActionRequested(aircraft, AdsbAircraftAction.ToggleSendToAprs))
        Else
            Dim disabledItem = New ToolStripMenuItem("Not sent to APRS (military)")
            disabledItem.Enabled = False
            _contextMenu.Items.Add(disabledItem)
        End If
    End Sub

    Private Sub AddMenuItem(text As String, handler As Action)
        Dim item = New ToolStripMenuItem(text)
        ' The click arguments are dropped; the item just runs the captured action.
        AddHandler item.Click, Sub(s, e) handler()
        _contextMenu.Items.Add(item)
    End Sub

    Private Sub OnRemoveStoredClick(sender As Object, e As EventArgs)
        If _storedGrid.SelectedRows.Count = 0 Then Exit Sub
        ' The Tag set in ShowStoredEntries supplies the hex as received, not the upper-case text
        ' shown.
        Dim hex = TryCast(_storedGrid.SelectedRows(0).Tag, String)
        If Not String.IsNullOrEmpty(hex) Then
            RaiseEvent ForgetRequested(hex)
        End If
    End Sub

    Friend Sub SaveWindowPlacement()
        Try
            ' Only a Normal window's bounds are stored, so maximized or minimized bounds never
            ' replace the saved placement.
            If WindowState <> FormWindowState.Normal Then Exit Sub
            My.Settings.aircraftListWindowLocation = Location
            My.Settings.aircraftListWindowSize = Size
        Catch ex As Exception
            functions.Log("AdsbListForm.SaveWindowPlacement: " & ex.Message)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        SaveWindowPlacement()
        ' Placement is saved on every kind of close, but only a user close is cancelled and turned
        ' into Hide, so the form and its state stay alive for reuse; other close reasons go on to
        ' close the form.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Hide()
        End If
        MyBase.OnFormClosing(e)
    End Sub

End Class
