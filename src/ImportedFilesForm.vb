''' <summary>
''' File > Imported Files: the GPX, KML and GeoJSON files on the map. A tick shows the file's
''' items, no tick hides them; the buttons restyle an import's tracks, save it as a new file,
''' and remove one import or all of them. The list follows GisImportRegistry.Changed.
''' </summary>
Friend Class ImportedFilesForm

    Public Sub New()
        Text = "Imported Files"
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False
        Size = New Size(640, 340)
        MinimumSize = New Size(480, 240)

        _list.View = View.Details
        _list.CheckBoxes = True
        _list.FullRowSelect = True
        _list.HideSelection = False
        _list.MultiSelect = False
        _list.ShowItemToolTips = True
        _list.Dock = DockStyle.Fill
        _list.Columns.Add("File", 230)
        _list.Columns.Add("Type", 70)
        _list.Columns.Add("Items", 60, HorizontalAlignment.Right)
        _list.Columns.Add("Imported", 140)
        ' ItemChecked also fires when FillList sets Checked; OnItemChecked ignores those through
        ' _isFilling.
        AddHandler _list.ItemChecked, AddressOf OnItemChecked
        AddHandler _list.SelectedIndexChanged, Sub() UpdateButtons()

        Dim buttonPanel As New FlowLayoutPanel With {.Dock = DockStyle.Right, .Width = 130, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(6)}
        _styleButton.Text = "Edit Style..."
        ' Only the first route is restyled; UpdateButtons enables this button only when
        ' Routes.Count is above zero.
        AddHandler _styleButton.Click, Sub() Main.BeginTrackStyleEdit(SelectedImport().Routes(0))
        _saveButton.Text = "Save As..."
        AddHandler _saveButton.Click, Sub() Main.SaveImportToNewFile(SelectedImport(), Me)
        _removeButton.Text = "Remove..."
        AddHandler _removeButton.Click, Sub() Main.RemoveGisImportWithConfirmation(SelectedImport(), Me)
        _removeAllButton.Text = "Remove All..."
        AddHandler _removeAllButton.Click, Sub() Main.RemoveAllGisImportsWithConfirmation(Me)
        Dim closeButton As New Button With {.Text = "Close"}
        AddHandler closeButton.Click, Sub() Close()
        For Each button In {_styleButton, _saveButton, _removeButton, _removeAllButton, closeButton}
            ' 112 pixels fits the 130-pixel panel less its 6-pixel padding on each side, leaving
            ' 118.
            button.Size = New Size(112, 28)
            buttonPanel.Controls.Add(button)
        Next
        CancelButton = closeButton

        Controls.Add(_list)
        Controls.Add(buttonPanel)
        ' The registry event is shared, so OnFormClosed must remove this handler or a closed form
        ' would keep receiving it.
        AddHandler GisImportRegistry.Changed, AddressOf OnImportsChanged
        FillList()
    End Sub

    Private Sub FillList()
        ' The selection is taken before the clear so the same import, matched by reference, is
        ' selected again after the refill.
        Dim selected As GisImport = SelectedImport()
        _isFilling = True
        _list.BeginUpdate()
        _list.Items.Clear()
        For Each session In GisImportRegistry.AllImports
            ' Checked is the inverse of IsHidden; the tooltip shows the file's full path.
            Dim item As New ListViewItem({session.DisplayName, session.Format.ToString().ToUpperInvariant(),
                                          session.ItemCount.ToString(), FormatLocalDateTime(session.ImportedAt, False)}) With {
                .Tag = session, .Checked = Not session.IsHidden, .ToolTipText = session.FilePath}
            _list.Items.Add(item)
            If session Is selected Then item.Selected = True
        Next
        _list.EndUpdate()
        _isFilling = False
        UpdateButtons()
    End Sub

    Private Function SelectedImport() As GisImport
        ' MultiSelect is off, so at most one item is selected.
        Return If(_list.SelectedItems.Count = 0, Nothing, CType(_list.SelectedItems(0).Tag, GisImport))
    End Function

    Private Sub UpdateButtons()
        Dim session As GisImport = SelectedImport()
        ' A hidden import's tracks are off the map, so they can't be restyled there.
        _styleButton.Enabled = session IsNot Nothing AndAlso Not session.IsHidden AndAlso session.Routes.Count > 0
        _saveButton.Enabled = session IsNot Nothing
        _removeButton.Enabled = session IsNot Nothing
        ' Remove All needs only a listed import, not a selection.
        _removeAllButton.Enabled = _list.Items.Count > 0
    End Sub

    Private Sub OnItemChecked(sender As Object, e As ItemCheckedEventArgs)
        If _isFilling Then Exit Sub
        ' Unticking passes True to SetHidden; the resulting Changed event refills the list through
        ' OnImportsChanged.
        GisImportRegistry.SetHidden(CType(e.Item.Tag, GisImport), Not e.Item.Checked)
    End Sub

    ''' <summary>
    ''' The list is refilled after the event, never inside the check or click that caused it.
    ''' </summary>
    Private Sub OnImportsChanged(sender As Object, e As EventArgs)
        ' BeginInvoke needs a window handle, so an event before the handle exists or after
        ' disposal is dropped.
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        ' The second IsDisposed check covers the form closing between the post and its run.
        BeginInvoke(New Action(Sub() If Not IsDisposed Then FillList()))
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        RemoveHandler GisImportRegistry.Changed, AddressOf OnImportsChanged
        MyBase.OnFormClosed(e)
    End Sub
End Class
