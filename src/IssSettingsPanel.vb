''' <summary>
''' Builds a scrollable two-column settings page entirely in code, fills its controls from
''' My.Settings and writes them back. The constructor suspends every container it creates through
''' SuspendUntilBuilt, adds rows with small helpers, then resumes the containers innermost first and
''' lays out the panel once. The host calls LoadSettings to show stored values and SaveSettings to
''' store them. UpdateEnabledStates keeps the dependent inputs matched to the footprint and track
''' boxes. The satellite list is filled from the saved catalog or from a background download, and
''' its ItemCheck handler caps the ticks at ten except while FillList is filling it.
''' </summary>
Public Class IssSettingsPanel
    Inherits UserControl

    Private Const OuterPadding As Integer = 12
    Private Const ColumnGap As Integer = 16
    ''' <summary>
    ''' Maximum label width before text wraps, scaled through ScaleForDpi in NewLabel.
    ''' </summary>
    Private Const WrapWidth As Integer = 520
    ''' <summary>
    ''' Applied as it stands in ConfigureNumeric, without DPI scaling.
    ''' </summary>
    Private Const NumericWidth As Integer = 70
    Private Const ListHeight As Integer = 100
    Private Const StatusLabelWidth As Integer = 320
    ''' <summary>
    ''' Converts between stored opacity fractions and the whole percents shown in the boxes, so 0.12
    ''' is shown as 12 and 12 is saved as 0.12. It is also used as the 100 percent width of the
    ''' stretching table columns.
    ''' </summary>
    Private Const PercentFactor As Single = 100.0F

    ' --- Controls that are read and saved when the settings are saved ---
    Private ReadOnly _showFootprintCheckBox As New CheckBox
    ''' <summary>
    ''' Its BackColor is the chosen colour itself: LoadSettings sets it, the colour dialog changes
    ''' it, and SaveSettings stores it.
    ''' </summary>
    Private ReadOnly _colorSwatch As New Button
    Private ReadOnly _colorChangeButton As New Button
    Private ReadOnly _fillOpacityUpDown As New NumericUpDown
    Private ReadOnly _borderOpacityUpDown As New NumericUpDown
    Private ReadOnly _lineWidthUpDown As New NumericUpDown
    Private ReadOnly _showLabelCheckBox As New CheckBox
    Private ReadOnly _showTrackCheckBox As New CheckBox
    Private ReadOnly _trackBehindUpDown As New NumericUpDown
    Private ReadOnly _trackAheadUpDown As New NumericUpDown
    Private ReadOnly _refreshUpDown As New NumericUpDown
    Private ReadOnly _notifyCheckBox As New CheckBox
    Private ReadOnly _digipeatAlertCheckBox As New CheckBox
    Private ReadOnly _startAtStartupCheckBox As New CheckBox
    ''' <summary>
    ''' Every item is a SatelliteChoice, so GetCheckedIds can cast items back to read their ids.
    ''' </summary>
    Private ReadOnly _satelliteList As New CheckedListBox
    Private ReadOnly _updateListButton As New Button
    ''' <summary>
    ''' Shared by the download progress, download errors, ShowListStatus and the tick-limit message,
    ''' so each of these overwrites the others.
    ''' </summary>
    Private ReadOnly _listStatusLabel As New Label
    Private ReadOnly _satFootprintCheckBox As New CheckBox
    Private ReadOnly _satTrackCheckBox As New CheckBox

    ' True while the list is being filled from code.
    ' ItemCheck ignores those calls, so only real user clicks are refused.
    Private _isLoadingList As Boolean

    ' Containers whose layout is suspended while the panel is built;
    ' they are resumed at the end of the constructor.
    Private ReadOnly _suspendedContainers As New List(Of Control)

    Public Sub New()
        ' Layout stays suspended until every child exists, so adding each row does not trigger a
        ' separate relayout.
        Me.SuspendLayout()
        Me.Dock = DockStyle.Fill
        Me.AutoScroll = True

        BuildLayout()
        ' Runs before any LoadSettings call, so the unchecked default boxes already grey out their
        ' dependent inputs.
        UpdateEnabledStates()

        ' Resume every suspended container now that the panel is built.
        For i As Integer = _suspendedContainers.Count - 1 To 0 Step -1
            ' Containers are resumed from the last suspended to the first, so inner tables and
            ' groups come before the containers that hold them. No layout happens at this step;
            ' the single performLayout on the panel below then sizes the whole tree once.
            _suspendedContainers(i).ResumeLayout(performLayout:=False)
        Next
        ' Nothing resumes containers after this point, so SuspendUntilBuilt is only for use while
        ' the constructor runs.
        _suspendedContainers.Clear()

        Me.ResumeLayout(performLayout:=True)
    End Sub

    ''' <summary>
    ''' Records the container so the constructor can resume it later. A container passed here and
    ''' never resumed would keep its layout suspended.
    ''' </summary>
    Private Sub SuspendUntilBuilt(container As Control)
        _suspendedContainers.Add(container)
        container.SuspendLayout()
    End Sub

    ' Scale a fixed pixel size to the screen's DPI (120% / 150% displays).
    Private Function ScaleForDpi(value As Integer) As Integer
        ' A DeviceDpi of 0 falls back to 96, the 100 percent baseline. Example: 50 pixels at 144
        ' dpi gives 50 * 144 / 96 = 75.
        Dim dpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)
        ' CInt rounds half to even. Example: 26 at 120 dpi is 32.5, which becomes 32.
        Return CInt(value * dpi / 96.0)
    End Function

    ''' <summary>
    ''' Each row helper appends a new row to its table, so the order of the calls here is the order
    ''' of the rows on screen.
    ''' </summary>
    Private Sub BuildLayout()
        ' Two columns in one layout row. The left column holds what is drawn
        ' on the map, the right column the alerts and the other satellites.
        Dim columns As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(OuterPadding)
        }
        ' The two columns split the panel width in equal halves.
        columns.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        columns.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        columns.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        SuspendUntilBuilt(columns)

        ' A column is a stack of sections; every group gets its own inner table.
        Dim leftColumn As TableLayoutPanel = NewStack(0, ColumnGap \ 2)
        Dim rightColumn As TableLayoutPanel = NewStack(ColumnGap \ 2, 0)
        columns.Controls.Add(leftColumn, 0, 0)
        columns.Controls.Add(rightColumn, 1, 0)
        ' The table is docked to the top and sizes to its content, so the panel's AutoScroll
        ' scrolls it when it is taller than the panel.
        Me.Controls.Add(columns)

        ' --- Left column : what is drawn, on the map and on the ground ---
        Dim mapBox As TableLayoutPanel = AddSection(leftColumn, "On the map")
        _showFootprintCheckBox.Text = "Show the circle where the ISS can be heard"
        AddFullRow(mapBox, PrepareCheckBox(_showFootprintCheckBox))
        ' Wired here, so the CheckedChanged events raised when LoadSettings sets the box also
        ' update the enabled states.
        AddHandler _showFootprintCheckBox.CheckedChanged, AddressOf OnFootprintChecked

        ' A flat button shows the chosen color; clicking it opens the color dialog.
        _colorSwatch.Size = New Size(ScaleForDpi(50), ScaleForDpi(26))
        _colorSwatch.FlatStyle = FlatStyle.Flat
        _colorSwatch.TabStop = False
        ' The swatch and the Change button share one handler, so both open the same dialog.
        AddHandler _colorSwatch.Click, AddressOf OnChangeColorClick

        _colorChangeButton.Text = "Change..."
        _colorChangeButton.AutoSize = True
        AddHandler _colorChangeButton.Click, AddressOf OnChangeColorClick

        ' WrapContents False keeps the swatch and the button on one line inside the table's input
        ' column.
        Dim colorItems As New FlowLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False,
            .Margin = New Padding(0)
        }
        SuspendUntilBuilt(colorItems)
        colorItems.Controls.Add(_colorSwatch)
        colorItems.Controls.Add(_colorChangeButton)
        ' Passing Nothing as the unit makes AddRow stretch the colour pair across columns 1 and 2.
        AddRow(mapBox, NewLabel("Range & Path color"), colorItems, Nothing)

        ' Ranges and defaults are in whole percent. The default of 12 becomes a stored 0.12 on
        ' save.
        ConfigureNumeric(_fillOpacityUpDown, 0, 100, 12, 1)
        AddRow(mapBox, NewLabel("Range fill opacity"), _fillOpacityUpDown, NewLabel("%"))
        ConfigureNumeric(_borderOpacityUpDown, 0, 100, 80, 1)
        AddRow(mapBox, NewLabel("Range outline opacity"), _borderOpacityUpDown, NewLabel("%"))
        ' One width serves both the outline and the track, which is why UpdateEnabledStates
        ' enables it when either one is on.
        ConfigureNumeric(_lineWidthUpDown, 1, 10, 2, 1)
        AddRow(mapBox, NewLabel("Range outline & Track width"), _lineWidthUpDown, NewLabel("pixels"))
        ' The doubled quotes put literal quote marks around ISS in the text.
        _showLabelCheckBox.Text = "Show ""ISS"" next to the icon"
        AddFullRow(mapBox, PrepareCheckBox(_showLabelCheckBox))

        Dim trackBox As TableLayoutPanel = AddSection(leftColumn, "Ground track")
        _showTrackCheckBox.Text = "Draw the ISS ground track (dashed behind, solid ahead)"
        AddFullRow(trackBox, PrepareCheckBox(_showTrackCheckBox))
        AddHandler _showTrackCheckBox.CheckedChanged, AddressOf OnTrackChecked
        ConfigureNumeric(_trackBehindUpDown, 0, 180, 45, 5)
        AddRow(trackBox, NewLabel("Minutes behind the ISS"), _trackBehindUpDown, Nothing)
        ConfigureNumeric(_trackAheadUpDown, 0, 300, 90, 5)
        AddRow(trackBox, NewLabel("Minutes ahead of the ISS (one orbit is about 92)"), _trackAheadUpDown, Nothing)

        Dim sourceBox As TableLayoutPanel = AddSection(leftColumn, "Live position service")
        ' Minimum and default are both 2 seconds, so the box opens at its lowest value.
        ConfigureNumeric(_refreshUpDown, 2, 60, 2, 1)
        AddRow(sourceBox, NewLabel("Ask the service every"), _refreshUpDown, NewLabel("seconds"))
        AddFullRow(sourceBox, NewHint("Only used when there is no recent orbit data."))

        ' --- Right column : Alerts and startup, Other satellites ---
        Dim alertsBox As TableLayoutPanel = AddSection(rightColumn, "Alerts and startup")
        _notifyCheckBox.Text = "Tell me in the Events list when the ISS is in range"
        AddFullRow(alertsBox, PrepareCheckBox(_notifyCheckBox))
        AddFullRow(alertsBox, NewHint("Also when it leaves. Uses your own position."))
        _digipeatAlertCheckBox.Text = "Alert when the ISS repeats my packets"
        AddFullRow(alertsBox, PrepareCheckBox(_digipeatAlertCheckBox))
        AddFullRow(alertsBox,
            NewHint("Plays a sound and adds the packet to the Events list when one of your own " &
                    "packets comes back through the ISS digipeater (RS0ISS)."))
        ' The CheckBox treats & as a mnemonic prefix, so && shows one literal ampersand. Labels
        ' from NewLabel set UseMnemonic False and need no doubling.
        _startAtStartupCheckBox.Text = "Show the ISS && satellites when PinPoint starts"
        AddFullRow(alertsBox, PrepareCheckBox(_startAtStartupCheckBox))

        Dim otherBox As TableLayoutPanel = AddSection(rightColumn, "Other satellites")
        ' The 10 here and the two 10s in OnSatelliteItemCheck must stay equal, or the text will
        ' disagree with the limit that is enforced.
        AddFullRow(otherBox, NewLabel("Also show these low-orbit amateur satellites (up to " _
                                      & CStr(10) & "):"))
        ' CheckOnClick lets a single click toggle a tick. IntegralHeight False keeps the scaled
        ' height exactly, instead of snapping it to whole items.
        _satelliteList.CheckOnClick = True
        _satelliteList.IntegralHeight = False
        _satelliteList.Height = ScaleForDpi(ListHeight)
        ' Left and right anchors stretch the list across the column width.
        _satelliteList.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        AddHandler _satelliteList.ItemCheck, AddressOf OnSatelliteItemCheck
        AddFullRow(otherBox, _satelliteList)

        _updateListButton.Text = "Update list from CelesTrak"
        _updateListButton.AutoSize = True
        AddHandler _updateListButton.Click, AddressOf OnUpdateListClick
        _listStatusLabel.AutoSize = True
        ' The width is capped so long download error messages wrap. A height of 0 leaves the
        ' height unlimited.
        _listStatusLabel.MaximumSize = New Size(ScaleForDpi(StatusLabelWidth), 0)
        _listStatusLabel.ForeColor = Color.DimGray
        ' Mnemonics are off so an & inside an error message is shown as it is.
        _listStatusLabel.UseMnemonic = False
        _listStatusLabel.Margin = New Padding(10, 6, 3, 3)

        ' Wrapping lets the status label drop below the button when the column is narrow.
        Dim actionsLine As New FlowLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .Margin = New Padding(0)
        }
        SuspendUntilBuilt(actionsLine)
        actionsLine.Controls.Add(_updateListButton)
        actionsLine.Controls.Add(_listStatusLabel)
        AddFullRow(otherBox, actionsLine)

        _satFootprintCheckBox.Text = "Draw a circle around each satellite"
        _satTrackCheckBox.Text = "Draw each satellite's ground track"
        Dim perSatellite As New FlowLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .Margin = New Padding(0)
        }
        SuspendUntilBuilt(perSatellite)
        perSatellite.Controls.Add(PrepareCheckBox(_satFootprintCheckBox))
        perSatellite.Controls.Add(PrepareCheckBox(_satTrackCheckBox))
        AddFullRow(otherBox, perSatellite)

        ' Source notice, at the bottom of the left column.
        Dim note As Label = NewHint("Digipeater RS0ISS, 145.825 MHz. " &
                                    "Data: CelesTrak, wheretheiss.at.")
        note.Margin = New Padding(3, 2, 3, 6)
        ' Called after the three sections are added to the left column, so the note is its last
        ' row.
        AddStackRow(leftColumn, note)
    End Sub

    ''' <summary>
    ''' Builds a one-column table that grows by one row with each AddStackRow call. Its left and
    ''' right margins carry the half gaps between the two columns.
    ''' </summary>
    Private Function NewStack(leftMargin As Integer, rightMargin As Integer) As TableLayoutPanel
        Dim stack As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .RowCount = 0,
            .Margin = New Padding(leftMargin, 0, rightMargin, 0)
        }
        stack.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, PercentFactor))
        SuspendUntilBuilt(stack)
        Return stack
    End Function

    ''' <summary>
    ''' Wraps a new three-column table in a titled GroupBox, appends the group to the stack, and
    ''' returns the table so the caller can add rows to it. Column 0 takes the remaining width for
    ''' captions, while columns 1 and 2 size themselves to the input and the unit.
    ''' </summary>
    Private Function AddSection(stack As TableLayoutPanel, title As String) As TableLayoutPanel
        Dim group As New GroupBox With {
            .Text = title,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .Padding = New Padding(8, 4, 8, 8),
            .Margin = New Padding(0, 0, 0, 10)
        }
        Dim table As New TableLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Dock = DockStyle.Top,
            .ColumnCount = 3,
            .RowCount = 0
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, PercentFactor))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        SuspendUntilBuilt(group)
        SuspendUntilBuilt(table)
        group.Controls.Add(table)
        AddStackRow(stack, group)
        Return table
    End Function

    ''' <summary>
    ''' Appends one auto-sized row at the bottom. A GroupBox docks to fill the column width; any
    ''' other control, such as the source note, keeps its own size.
    ''' </summary>
    Private Shared Sub AddStackRow(stack As TableLayoutPanel, child As Control)
        stack.RowCount += 1
        stack.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        child.Dock = If(TypeOf child Is GroupBox, DockStyle.Top, DockStyle.None)
        stack.Controls.Add(child, 0, stack.RowCount - 1)
    End Sub

    ''' <summary>
    ''' Places the caption in column 0, the input in column 1 and the optional unit in column 2 of a
    ''' new last row. Example: on a table with three rows, RowCount becomes 4 and all three controls
    ''' go into row 3.
    ''' </summary>
    Private Shared Sub AddRow(table As TableLayoutPanel, caption As Control, input As Control, unit As Control)
        Dim row As Integer
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        row = table.RowCount - 1

        table.Controls.Add(caption, 0, row)
        ' Replaces any anchor and margin the caller set on the input. The 6-pixel left margin
        ' separates the input from its caption.
        input.Anchor = AnchorStyles.Left
        input.Margin = New Padding(6, 3, 3, 3)
        table.Controls.Add(input, 1, row)

        If unit IsNot Nothing Then
            table.Controls.Add(unit, 2, row)
        Else
            ' Without a unit, the input spans columns 1 and 2, so wide inputs such as the colour
            ' pair are not squeezed.
            table.SetColumnSpan(input, 2)
        End If
    End Sub

    ''' <summary>
    ''' Gives the child its own row spanning all three columns. Checkboxes, hints, the satellite
    ''' list and the flow panels are added this way.
    ''' </summary>
    Private Shared Sub AddFullRow(table As TableLayoutPanel, child As Control)
        table.RowCount += 1
        table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        table.Controls.Add(child, 0, table.RowCount - 1)
        table.SetColumnSpan(child, 3)
    End Sub

    ''' <summary>
    ''' Changes the given CheckBox and returns the same instance, so it can be passed inline to
    ''' AddFullRow or to a flow panel.
    ''' </summary>
    Private Function PrepareCheckBox(box As CheckBox) As CheckBox
        box.AutoSize = True
        box.Anchor = AnchorStyles.Left
        box.Margin = New Padding(3, 4, 3, 4)
        Return box
    End Function

    ''' <summary>
    ''' Creates a left-anchored caption that wraps at the scaled WrapWidth. Mnemonics are off so
    ''' &amp; is shown as it is.
    ''' </summary>
    Private Function NewLabel(labelText As String) As Label
        Return New Label With {
            .Text = labelText,
            .AutoSize = True,
            .Anchor = AnchorStyles.Left,
            .Margin = New Padding(3, 6, 3, 6),
            .UseMnemonic = False,
            .MaximumSize = New Size(ScaleForDpi(WrapWidth), 0)
        }
    End Function

    ''' <summary>
    ''' The 24-pixel left indent sets hints apart from captions and checkboxes, which use 3. The
    ''' grey colour marks them as secondary text.
    ''' </summary>
    Private Function NewHint(hintText As String) As Label
        Dim hint As Label = NewLabel(hintText)
        hint.ForeColor = Color.DimGray
        hint.Margin = New Padding(24, 2, 3, 6)
        Return hint
    End Function

    ''' <summary>
    ''' Minimum and Maximum are set before Value, so the default is checked against the new range. A
    ''' default outside that range would make the Value assignment throw.
    ''' </summary>
    Private Shared Sub ConfigureNumeric(box As NumericUpDown,
                                        minimum As Integer, maximum As Integer,
                                        value As Integer, increment As Integer)
        box.Minimum = minimum
        box.Maximum = maximum
        box.DecimalPlaces = 0
        box.Increment = increment
        box.Value = value
        box.Width = NumericWidth
    End Sub

    ' Grey out the controls that no longer make sense when their parent
    ' feature is switched off.
    Private Sub UpdateEnabledStates()
        ' Colour and width apply to both the circle and the track, so they stay enabled if either
        ' is on. Opacity applies only to the circle, and the minutes only to the track. Example:
        ' circle off and track on leaves colour, width and both minute boxes enabled, and greys
        ' out the two opacity boxes.
        Dim footprintOn As Boolean = _showFootprintCheckBox.Checked
        Dim drawingOn As Boolean = footprintOn OrElse _showTrackCheckBox.Checked

        _colorSwatch.Enabled = drawingOn
        _colorChangeButton.Enabled = drawingOn
        _fillOpacityUpDown.Enabled = footprintOn
        _borderOpacityUpDown.Enabled = footprintOn
        _lineWidthUpDown.Enabled = drawingOn
        _trackBehindUpDown.Enabled = _showTrackCheckBox.Checked
        _trackAheadUpDown.Enabled = _showTrackCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Both checkbox handlers just recompute all the states, so the order of the events does not
    ''' matter.
    ''' </summary>
    Private Sub OnFootprintChecked(sender As Object, e As EventArgs)
        UpdateEnabledStates()
    End Sub

    Private Sub OnTrackChecked(sender As Object, e As EventArgs)
        UpdateEnabledStates()
    End Sub

    Private Sub OnChangeColorClick(sender As Object, e As EventArgs)
        Using dialog As New ColorDialog()
            ' The dialog opens on the current swatch colour.
            dialog.Color = _colorSwatch.BackColor
            dialog.FullOpen = True
            If dialog.ShowDialog(Me.FindForm()) = DialogResult.OK Then
                ' Rebuilding the colour from R, G and B alone forces the alpha to 255, so the
                ' stored colour is always opaque and a named colour becomes a plain RGB value.
                _colorSwatch.BackColor = Color.FromArgb(dialog.Color.R, dialog.Color.G, dialog.Color.B)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the list in two passes. Catalog entries come first, each ticked if its id is in
    ''' selectedIds. Then every selected id that is missing from the catalog is added as a ticked
    ''' placeholder. The loading flag lets the ticks set here bypass the ten-item limit, so all
    ''' saved ids are shown ticked.
    ''' </summary>
    Private Sub FillList(catalog As List(Of TleElements), selectedIds As ICollection(Of Integer))
        _isLoadingList = True
        Try
            _satelliteList.BeginUpdate()
            _satelliteList.Items.Clear()
            ' Collects the catalog ids for the second pass. If an id appears twice in the catalog,
            ' each copy gets its own line and both are ticked when selected.
            Dim inCatalog As New HashSet(Of Integer)
            For Each elements As TleElements In catalog
                inCatalog.Add(elements.NoradId)
                _satelliteList.Items.Add(New SatelliteChoice(elements.NoradId, elements.Name),
                                         selectedIds.Contains(elements.NoradId))
            Next
            ' If the chosen satellite vanished from the downloaded list, still
            ' show it, with its NORAD number, so it can be unticked.
            For Each id As Integer In selectedIds
                If Not inCatalog.Contains(id) Then
                    _satelliteList.Items.Add(New SatelliteChoice(id, "Satellite not in the current list"), True)
                End If
            Next
            _satelliteList.EndUpdate()
        Finally
            ' Reset in Finally, so an exception while filling cannot leave the tick limit switched
            ' off.
            _isLoadingList = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns the ticked ids in list order. The cast relies on FillList adding only
    ''' SatelliteChoice items.
    ''' </summary>
    Private Function GetCheckedIds() As List(Of Integer)
        Dim ids As New List(Of Integer)
        For Each item As Object In _satelliteList.CheckedItems
            ids.Add(DirectCast(item, SatelliteChoice).NoradId)
        Next
        Return ids
    End Function

    Private Sub ShowListStatus(catalogCount As Integer)
        ' DateTime.MinValue means no saved time is known, and the time is then left out of the
        ' text.
        Dim savedAt As DateTime = SatelliteElementService.GetSavedCatalogTime()
        ' A count of zero always shows the download prompt, whatever the saved time is.
        If catalogCount = 0 Then
            _listStatusLabel.Text = "No satellite list yet. Click the button to download it (needs the internet)."
        Else
            ' Example: a catalog of 42 with a known saved time gives "42 satellites in the list,
            ' downloaded" followed by the local short date and time.
            _listStatusLabel.Text = CStr(catalogCount) & " satellites in the list" &
                                    If(savedAt <> DateTime.MinValue,
                                       ", downloaded " & savedAt.ToLocalTime().ToString("g") & ".", ".")
        End If
    End Sub

    ' Refuse to tick more than 10 boxes, but explain it.
    Private Sub OnSatelliteItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _isLoadingList Then Return
        ' While ItemCheck runs, CheckedItems still reflects the state before this click. With ten
        ' boxes ticked, the count is 10 and the eleventh tick is refused. Unticking never reaches
        ' this branch.
        If e.NewValue = CheckState.Checked AndAlso _satelliteList.CheckedItems.Count >= 10 Then
            ' Setting the new value back to the current one cancels the tick.
            e.NewValue = e.CurrentValue
            _listStatusLabel.Text = "You can show up to " & CStr(10) &
                                    " satellites. Untick one first."
        End If
    End Sub

    Private Sub OnUpdateListClick(sender As Object, e As EventArgs)
        ' Disabling the button keeps a second download from starting; OnListDownloaded enables it
        ' again.
        _updateListButton.Enabled = False
        _listStatusLabel.Text = "Downloading the list from CelesTrak..."

        ' Remember the ticks, then reload the list once the download has landed.
        Dim selectedBefore As List(Of Integer) = GetCheckedIds()
        ' DownloadCatalogNow runs on a pool thread. The continuation is scheduled on the UI
        ' synchronization context captured here, so OnListDownloaded can touch the controls. The
        ' continuation runs whether the task succeeded, failed or was cancelled.
        Task.Run(Function() SatelliteElementService.DownloadCatalogNow()) _
            .ContinueWith(Sub(download) OnListDownloaded(download, selectedBefore),
                          TaskScheduler.FromCurrentSynchronizationContext())
    End Sub

    Private Sub OnListDownloaded(download As Task(Of List(Of TleElements)), selectedBefore As List(Of Integer))
        ' The panel may have been closed during the download; returning here avoids touching
        ' disposed controls.
        If Me.IsDisposed Then Return
        _updateListButton.Enabled = True

        If download.IsFaulted OrElse download.IsCanceled Then
            ' A faulted task holds an AggregateException, and GetBaseException gives the innermost
            ' message. A cancelled task has no exception, so fixed text is used instead.
            Dim reason As String = If(download.Exception IsNot Nothing,
                                      download.Exception.GetBaseException().Message, "the download was cancelled")
            ' On failure the reason is only logged and shown; the list and its ticks stay
            ' unchanged.
            functions.Log("IssSettingsPanel: satellite list download failed: " & reason)
            _listStatusLabel.Text = "The list could not be downloaded: " & reason &
                                    ". Check your internet connection and try again."
            Return
        End If

        ' The ticks remembered before the download are applied to the new catalog. Ids missing
        ' from it come back as placeholders.
        FillList(download.Result, selectedBefore)
        ShowListStatus(download.Result.Count)
    End Sub

    ''' <summary>
    ''' Sets each control from My.Settings. Setting the two drawing checkboxes fires their handlers,
    ''' and UpdateEnabledStates runs once more at the end to cover every case.
    ''' </summary>
    Public Sub LoadSettings()
        _showFootprintCheckBox.Checked = My.Settings.issShowFootprint
        Dim footprintColor As Color = My.Settings.issFootprintColor
        ' The alpha is dropped here too, so the swatch always shows an opaque colour.
        _colorSwatch.BackColor = Color.FromArgb(footprintColor.R, footprintColor.G, footprintColor.B)
        ' Stored fractions are scaled to percent, then clamped. Example: a stored 1.5 becomes 150
        ' and is clamped to 100, and -0.2 becomes -20 and is clamped to 0.
        _fillOpacityUpDown.Value = ClampValue(CDec(My.Settings.issFootprintFillOpacity * PercentFactor), _fillOpacityUpDown)
        _borderOpacityUpDown.Value = ClampValue(CDec(My.Settings.issFootprintBorderOpacity * PercentFactor), _borderOpacityUpDown)
        _lineWidthUpDown.Value = ClampValue(CDec(My.Settings.issFootprintLineWidth), _lineWidthUpDown)
        _showLabelCheckBox.Checked = My.Settings.issShowLabel
        _showTrackCheckBox.Checked = My.Settings.issShowTrack
        _trackBehindUpDown.Value = ClampValue(CDec(My.Settings.issTrackMinutesBehind), _trackBehindUpDown)
        _trackAheadUpDown.Value = ClampValue(CDec(My.Settings.issTrackMinutesAhead), _trackAheadUpDown)
        _refreshUpDown.Value = ClampValue(CDec(My.Settings.issRefreshSeconds), _refreshUpDown)
        _notifyCheckBox.Checked = My.Settings.issNotifyInRange
        _digipeatAlertCheckBox.Checked = My.Settings.issAlertOnDigipeat
        _startAtStartupCheckBox.Checked = My.Settings.issStartAtStartup
        _satFootprintCheckBox.Checked = My.Settings.satShowFootprints
        _satTrackCheckBox.Checked = My.Settings.satShowTracks

        ' The catalog is read from what is already saved, without downloading; ShowListStatus then
        ' reports its size.
        Dim catalog As List(Of TleElements) = SatelliteElementService.ReadSavedCatalog()
        FillList(catalog, SatelliteOverlayManager.ReadSelectedIds())
        ShowListStatus(catalog.Count)
        UpdateEnabledStates()
    End Sub

    ''' <summary>
    ''' Copies every control into My.Settings. Nothing here calls My.Settings.Save.
    ''' </summary>
    Public Sub SaveSettings()
        My.Settings.issShowFootprint = _showFootprintCheckBox.Checked
        My.Settings.issFootprintColor = _colorSwatch.BackColor
        ' Converts percent back to a fraction, so 12 becomes 0.12.
        My.Settings.issFootprintFillOpacity = CSng(_fillOpacityUpDown.Value) / PercentFactor
        My.Settings.issFootprintBorderOpacity = CSng(_borderOpacityUpDown.Value) / PercentFactor
        My.Settings.issFootprintLineWidth = CSng(_lineWidthUpDown.Value)
        My.Settings.issShowLabel = _showLabelCheckBox.Checked
        My.Settings.issShowTrack = _showTrackCheckBox.Checked
        ' Values have no decimal places, so CInt gives the whole number shown in the box.
        My.Settings.issTrackMinutesBehind = CInt(_trackBehindUpDown.Value)
        My.Settings.issTrackMinutesAhead = CInt(_trackAheadUpDown.Value)
        My.Settings.issRefreshSeconds = CInt(_refreshUpDown.Value)
        My.Settings.issNotifyInRange = _notifyCheckBox.Checked
        My.Settings.issAlertOnDigipeat = _digipeatAlertCheckBox.Checked
        My.Settings.issStartAtStartup = _startAtStartupCheckBox.Checked
        My.Settings.satShowFootprints = _satFootprintCheckBox.Checked
        My.Settings.satShowTracks = _satTrackCheckBox.Checked
        ' The ticked ids are joined in list order, so ids 101 and 202 become "101,202".
        ' Placeholder lines that are still ticked keep their ids.
        My.Settings.satSelectedIds = String.Join(",", GetCheckedIds())
    End Sub

    ' Keep a value inside the range of a NumericUpDown so Value never throws.
    Private Shared Function ClampValue(value As Decimal, box As NumericUpDown) As Decimal
        ' Example: 150 with Maximum 100 gives 100, and 0 on the line-width box, with Minimum 1,
        ' gives 1.
        Return Math.Max(box.Minimum, Math.Min(box.Maximum, value))
    End Function

    ''' <summary>
    ''' One line of the satellite list: the NORAD number is kept for the settings.
    ''' </summary>
    Private NotInheritable Class SatelliteChoice
        ''' <summary>
        ''' Kept in the item, so ids can be saved without parsing the display text.
        ''' </summary>
        Public ReadOnly Property NoradId As Integer
        Public ReadOnly Property Name As String

        Public Sub New(noradNumber As Integer, displayName As String)
            Me.NoradId = noradNumber
            Me.Name = displayName
        End Sub

        ''' <summary>
        ''' The list shows each item through ToString: the name, three spaces, then "(#" and the
        ''' number.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name & "   (#" & CStr(NoradId) & ")"
        End Function
    End Class
End Class
