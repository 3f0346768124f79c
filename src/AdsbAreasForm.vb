''' <summary>
''' The list of aircraft (ADS-B) areas: add, edit, remove and switch areas on or off, and choose
''' whether the map view is searched as well. It works on a copy; the caller stores Areas and
''' IsAlsoShowingMapView only after OK. Names and radii are asked with AdsbNewAreaForm, and a new
''' area is centred on the middle of the map.
''' </summary>
Public Class AdsbAreasForm
    ''' <summary>
    ''' Every change is made to _areas first, and FillList then rebuilds the rows from it, tagging
    ''' each row with its AdsbArea so selection and ticks map back to that object. OnItemCheck
    ''' writes ticks straight into IsEnabled and refuses a tick that would exceed
    ''' AdsbAreaStore.MaxEnabledAreas. _isFilling keeps that check quiet while FillList sets ticks
    ''' from the stored values. Because the ItemCheck handler is attached before the first FillList
    ''' call, that guard is needed from the constructor onward.
    ''' </summary>
    Private ReadOnly _areas As List(Of AdsbArea)
    Private ReadOnly _centerLatitude As Double
    Private ReadOnly _centerLongitude As Double
    ''' <summary>Set while the list is being filled, so the ticks set then are not checked.</summary>
    Private _isFilling As Boolean

    ''' <summary>
    ''' This returns the working list itself, so every add, edit, remove and tick made in the dialog
    ''' shows here, even after Cancel.
    ''' </summary>
    Public ReadOnly Property Areas As IEnumerable(Of AdsbArea)
        Get
            Return _areas
        End Get
    End Property

    Public ReadOnly Property IsAlsoShowingMapView As Boolean
        Get
            Return _mapViewCheckBox.Checked
        End Get
    End Property

    Public Sub New(areas As List(Of AdsbArea), centerLat As Double, centerLon As Double, alsoShowMapView As Boolean, selectedAreaId As String)
        ' ToList makes a new list, so adding or removing areas here leaves the caller's list as it
        ' was.
        _areas = areas.Select(Function(area) area.Clone()).ToList()
        _centerLatitude = centerLat
        _centerLongitude = centerLon

        Text = "Aircraft Areas"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(560, 330)

        Controls.Add(New Label() With {
            .Text = "Aircraft are looked for inside the ticked areas (at most " & AdsbAreaStore.MaxEnabledAreas & ").",
            .Location = New Point(12, 10), .AutoSize = True, .ForeColor = Color.DimGray})
        _list.View = View.Details
        _list.CheckBoxes = True
        _list.FullRowSelect = True
        _list.HideSelection = False
        _list.MultiSelect = False
        _list.Bounds = New Rectangle(12, 32, 430, 240)
        _list.Columns.Add("Name", 170)
        _list.Columns.Add("Radius", 80)
        _list.Columns.Add("Centre", 170)
        AddHandler _list.ItemCheck, AddressOf OnItemCheck
        AddHandler _list.DoubleClick, Sub() EditSelected()
        Controls.Add(_list)

        Dim addButton As New Button() With {.Text = "Add...", .Bounds = New Rectangle(454, 32, 94, 30)}
        AddHandler addButton.Click, Sub() AddArea()
        Dim editButton As New Button() With {.Text = "Edit...", .Bounds = New Rectangle(454, 68, 94, 30)}
        AddHandler editButton.Click, Sub() EditSelected()
        Dim removeButton As New Button() With {.Text = "Remove", .Bounds = New Rectangle(454, 104, 94, 30)}
        AddHandler removeButton.Click, Sub() RemoveSelected()
        Controls.AddRange({addButton, editButton, removeButton})

        _mapViewCheckBox.Text = "Also show aircraft in the map view"
        _mapViewCheckBox.AutoSize = True
        _mapViewCheckBox.Location = New Point(12, 284)
        _mapViewCheckBox.Checked = alsoShowMapView
        Controls.Add(_mapViewCheckBox)

        Dim okButton As New Button() With {.Text = "OK", .Bounds = New Rectangle(358, 290, 90, 30), .DialogResult = DialogResult.OK}
        Dim dismissButton As New Button() With {.Text = "Cancel", .Bounds = New Rectangle(458, 290, 90, 30), .DialogResult = DialogResult.Cancel}
        Controls.AddRange({okButton, dismissButton})
        AcceptButton = okButton
        CancelButton = dismissButton

        ' An id that matches no area gives Nothing, so no row is selected at the start.
        FillList(_areas.FirstOrDefault(Function(area) area.Id = selectedAreaId))
    End Sub

    Private Sub FillList(selected As AdsbArea)
        _isFilling = True
        _list.BeginUpdate()
        _list.Items.Clear()
        For Each area In _areas
            Dim item As New ListViewItem({area.Name, area.RadiusNauticalMiles.ToString("0") & " nm",
                                          area.Latitude.ToString("0.0000") & ", " & area.Longitude.ToString("0.0000")}) With {
                .Tag = area, .Checked = area.IsEnabled, .Selected = area Is selected}
            _list.Items.Add(item)
            If area Is selected Then item.EnsureVisible()
        Next
        _list.EndUpdate()
        _isFilling = False
    End Sub

    Private Function SelectedArea() As AdsbArea
        ' The Tag is the same object held in _areas, so changing the returned area changes the
        ' list entry too.
        Return If(_list.SelectedItems.Count = 0, Nothing, CType(_list.SelectedItems(0).Tag, AdsbArea))
    End Function

    Private Sub OnItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _isFilling Then Exit Sub
        Dim area As AdsbArea = CType(_list.Items(e.Index).Tag, AdsbArea)
        ' Only an off area being ticked is checked, and the count covers areas already on;
        ' unticking is never refused. For example, with a limit of 3 and three areas on, ticking a
        ' fourth is set back here.
        If e.NewValue = CheckState.Checked AndAlso Not area.IsEnabled AndAlso
           _areas.Where(Function(other) other.IsEnabled).Count() >= AdsbAreaStore.MaxEnabledAreas Then
            ' Putting NewValue back keeps the box unticked, so the row and IsEnabled stay in step.
            e.NewValue = CheckState.Unchecked
            MessageBox.Show(Me, "At most " & AdsbAreaStore.MaxEnabledAreas & " areas can be on at once. Untick another area first.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        area.IsEnabled = (e.NewValue = CheckState.Checked)
    End Sub

    Private Sub AddArea()
        Using form As New AdsbNewAreaForm("Add Aircraft Area",
                                          "Aircraft will be looked for inside a circle around the centre of the map. Choose how far from it to look.",
                                          "Area " & CStr(_areas.Count + 1), AdsbArea.DefaultRadiusNauticalMiles)
            If form.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' A new area is switched on unless the most areas are on already.
            Dim area As New AdsbArea With {.Name = form.AreaName, .RadiusNauticalMiles = form.RadiusNauticalMiles,
                                           .Latitude = _centerLatitude, .Longitude = _centerLongitude,
                                           .IsEnabled = _areas.Where(Function(other) other.IsEnabled).Count() < AdsbAreaStore.MaxEnabledAreas}
            ' FillList(area) rebuilds the rows, then selects and scrolls to the new one.
            _areas.Add(area)
            FillList(area)
        End Using
    End Sub

    Private Sub EditSelected()
        Dim area As AdsbArea = SelectedArea()
        If area Is Nothing Then Exit Sub
        Using form As New AdsbNewAreaForm("Edit Aircraft Area", "Change the name or the radius of the area; its centre stays where it is.",
                                          area.Name, area.RadiusNauticalMiles)
            ' On Cancel, the name and radius stay as they were. The centre is never changed by
            ' editing.
            If form.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            area.Name = form.AreaName
            area.RadiusNauticalMiles = form.RadiusNauticalMiles
            FillList(area)
        End Using
    End Sub

    Private Sub RemoveSelected()
        Dim area As AdsbArea = SelectedArea()
        If area Is Nothing Then Exit Sub
        _areas.Remove(area)
        ' After a removal no row is selected, so Edit and Remove do nothing until a row is picked
        ' again.
        FillList(Nothing)
    End Sub
End Class
