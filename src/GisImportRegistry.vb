Imports GMap.NET.WindowsForms

''' <summary>The collection of GIS imports currently sitting on the map, and the one
''' that is being filled in right now. This is the place where an import's items
''' are tracked, shown or hidden, and taken away again.</summary>
Friend NotInheritable Class GisImportRegistry
    ''' <summary>
    ''' The import that newly added items are filed under. BeginImport sets it; FinishImport,
    ''' Remove, MergeAllInto and Reset clear it. While it is Nothing, the Add methods only put items
    ''' on the overlay, so those items count as hand-drawn and FindOwner returns Nothing for them.
    ''' </summary>
    Private Shared _current As GisImport

    ''' <summary>The imports on the map, oldest first.</summary>
    Private Shared ReadOnly _imports As New List(Of GisImport)

    ''' <summary>
    ''' Every member is Shared, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Raised whenever an import is added, taken away, or changed.</summary>
    Friend Shared Event Changed As EventHandler

    ''' <summary>The imports currently on the map, oldest first.</summary>
    Friend Shared ReadOnly Property AllImports As IList(Of GisImport)
        Get
            ' Returns a copy, so callers can loop over it while Remove or SetHidden changes the
            ' registry. Adding to or removing from the returned list does not affect the registry.
            Return New List(Of GisImport)(_imports)
        End Get
    End Property

    ''' <summary>Returns True if there is at least one import on the map.</summary>
    Friend Shared ReadOnly Property HasImports As Boolean
        Get
            Return _imports.Count > 0
        End Get
    End Property

    ''' <summary>Returns True if at least one import is currently hidden.</summary>
    Friend Shared ReadOnly Property HasHiddenImports As Boolean
        Get
            Return _imports.Any(Function(session) session.IsHidden)
        End Get
    End Property

    Private Shared Sub OnChanged()
        ' The sender is always Nothing because the class has no instances, so handlers must not
        ' rely on it.
        RaiseEvent Changed(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Starts a new import.</summary>
    Friend Shared Function BeginImport(filePath As String, format As GisImportFormat) As GisImport
        ' The import joins the list right away, while it is still empty, so HasImports is already
        ' True during loading. BeginImport raises no Changed event; FinishImport does.
        Dim session As New GisImport(filePath, format)
        _imports.Add(session)
        ' Only one import is current at a time. Starting another one moves new items to it, and
        ' the earlier one stays in the list with what it already has.
        _current = session
        Return session
    End Function

    ''' <summary>Finishes an import that is no longer being filled in.
    ''' Returns True if the file had any items in it.</summary>
    Friend Shared Function FinishImport(session As GisImport) As Boolean
        If session Is Nothing Then Return False

        ' Clears _current only when it is this session, so finishing an older session does not cut
        ' off a newer one that is still loading.
        If _current Is session Then _current = Nothing

        Dim hasItems = session.ItemCount > 0
        ' A file that produced zero items leaves no entry behind, and the caller gets False.
        If Not hasItems Then _imports.Remove(session)

        OnChanged()
        Return hasItems
    End Function

#Region " Adding A New Item "

    ''' <summary>Adds a route that was just created to the map. If there is an
    ''' import currently going on, the route becomes part of that import.</summary>
    Friend Shared Sub AddRoute(route As GMapRoute)
        ' The route goes onto the overlay whether or not an import is running; only the ownership
        ' bookkeeping depends on _current.
        Main.routesOverlay.Routes.Add(route)
        If _current IsNot Nothing Then _current.Routes.Add(route)
    End Sub

    ''' <summary>Adds a polygon that was just created to the map. If there is an
    ''' import currently going on, the polygon becomes part of that import.</summary>
    Friend Shared Sub AddPolygon(polygon As GMapPolygon)
        Main.routesOverlay.Polygons.Add(polygon)
        If _current IsNot Nothing Then _current.Polygons.Add(polygon)
    End Sub

    ''' <summary>Adds a waypoint that was just created to the map. If there is an
    ''' import currently going on, the waypoint becomes part of that import.</summary>
    Friend Shared Sub AddWaypoint(waypoint As GMapMarker)
        Main.routesOverlay.Markers.Add(waypoint)
        If _current IsNot Nothing Then _current.Waypoints.Add(waypoint)
    End Sub

    ''' <summary>Adds a track label that was just created to the map. If there is an
    ''' import currently going on, the label becomes part of that import.</summary>
    Friend Shared Sub AddTrackLabel(label As GMapMarker)
        Main.routesOverlay.Markers.Add(label)
        If _current IsNot Nothing Then _current.TrackLabels.Add(label)
    End Sub

#End Region

#Region " Finding Items "

    ''' <summary>Finds the import that is filed under a particular file path, if
    ''' there is one.</summary>
    Friend Shared Function FindByPath(filePath As String) As GisImport
        ' A blank path returns Nothing without searching. Otherwise the match ignores case, so
        ' "C:\Maps\A.gpx" finds an import stored as "c:\maps\a.gpx". If several imports share a
        ' path, the oldest one is returned.
        Return If(String.IsNullOrWhiteSpace(filePath), Nothing,
            _imports.FirstOrDefault(Function(candidate) String.Equals(candidate.FilePath, filePath, StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>Finds the import that owns a particular item on the map.
    ''' Returns Nothing if the item does not belong to any import.</summary>
    Friend Shared Function FindOwner(item As Object) As GisImport
        If item Is Nothing Then Return Nothing

        ' Imports are searched oldest first and the first owner found wins. A marker matches
        ' whether it is filed as a waypoint or as a track label.
        For Each session In _imports
            Dim route = TryCast(item, GMapRoute)
            If route IsNot Nothing AndAlso session.Routes.Contains(route) Then Return session

            Dim polygon = TryCast(item, GMapPolygon)
            If polygon IsNot Nothing AndAlso session.Polygons.Contains(polygon) Then Return session

            Dim marker = TryCast(item, GMapMarker)
            If marker IsNot Nothing AndAlso (session.Waypoints.Contains(marker) OrElse
                                             session.TrackLabels.Contains(marker)) Then Return session
        Next

        Return Nothing
    End Function

    ''' <summary>Returns True if the item on the map is part of an import.
    ''' Items that were just drawn by hand are not part of an import.</summary>
    Friend Shared Function IsOwnedByImport(item As Object) As Boolean
        Return FindOwner(item) IsNot Nothing
    End Function

    ''' <summary>Forgets an item that just left the map. This does NOT remove the
    ''' item from the map.</summary>
    Friend Shared Sub ForgetItem(item As Object)
        Dim session = FindOwner(item)
        If session Is Nothing Then Return

        ' For the types the item is not, TryCast gives Nothing, and that Remove call leaves a list
        ' without Nothing entries unchanged. This lets one item be removed without a type switch.
        session.Routes.Remove(TryCast(item, GMapRoute))
        session.Polygons.Remove(TryCast(item, GMapPolygon))
        Dim marker = TryCast(item, GMapMarker)
        If marker IsNot Nothing Then
            session.Waypoints.Remove(marker)
            session.TrackLabels.Remove(marker)
        End If

        ' Forgetting the last item of an import also drops the import, in the same way that
        ' FinishImport drops an empty file.
        If session.ItemCount = 0 Then _imports.Remove(session)
        OnChanged()
    End Sub

#End Region

#Region " Show Or Hide "

    ''' <summary>Takes an import off the map, or puts it back on the map. The
    ''' import is not deleted, so this can be reversed at any time.</summary>
    Friend Shared Sub SetHidden(session As GisImport, isHidden As Boolean)
        ' Returns early, without repainting or raising Changed, when the import is already in the
        ' requested state. This keeps a second hide from touching the overlay.
        If session Is Nothing OrElse session.IsHidden = isHidden Then Return

        Try
            Dim mapOverlay = Main.routesOverlay

            If isHidden Then
                ' Hiding only takes items off the overlay. The session's lists keep them, which is
                ' what lets a later show put them back.
                For Each route In session.Routes : mapOverlay.Routes.Remove(route) : Next
                For Each polygon In session.Polygons : mapOverlay.Polygons.Remove(polygon) : Next
                For Each marker In session.Waypoints.Concat(session.TrackLabels) : mapOverlay.Markers.Remove(marker) : Next
            Else
                ' The Contains checks keep an item from being added twice when it is already on
                ' the overlay.
                For Each polygon In session.Polygons
                    If Not mapOverlay.Polygons.Contains(polygon) Then mapOverlay.Polygons.Add(polygon)
                Next
                For Each route In session.Routes
                    If Not mapOverlay.Routes.Contains(route) Then mapOverlay.Routes.Add(route)
                Next
                For Each marker In session.Waypoints.Concat(session.TrackLabels)
                    If Not mapOverlay.Markers.Contains(marker) Then mapOverlay.Markers.Add(marker)
                Next
            End If

            ' This line is reached only after every loop has finished, so an exception leaves
            ' IsHidden at its previous value.
            session.IsHidden = isHidden
            Log("GisImportRegistry: " & If(isHidden, "Hid", "Showed") &
                " import '" & session.DisplayName & "'")
        Catch ex As Exception
            Log("!!Error in GisImportRegistry.SetHidden: " & ex.Message)
        End Try

        ' The repaint and the Changed event happen even after a logged error, so the map and any
        ' listeners refresh either way.
        Main.MapControl1.Invalidate()
        OnChanged()
    End Sub

    ''' <summary>Puts every hidden import back on the map.</summary>
    Friend Shared Sub ShowAllHidden()
        ' Loops over a copy of the list, because each SetHidden raises Changed and a handler may
        ' change the registry.
        For Each session In New List(Of GisImport)(_imports)
            If session.IsHidden Then SetHidden(session, False)
        Next
    End Sub

    ''' <summary>Points an existing import at a new file. The import keeps the
    ''' items it already has, and it forgets its old saved style because it
    ''' belongs to a different file now.</summary>
    Friend Shared Sub Rebind(session As GisImport, filePath As String, format As GisImportFormat)
        If session Is Nothing Then Return

        ' Only the file identity changes. The items and the hidden state stay as they are.
        session.FilePath = filePath
        session.Format = format
        ' After this, SaveCurrentImports stores HasSavedStyle as False for this import.
        session.HasSavedStyle = False
        Log("GisImportRegistry: Import now uses '" & session.DisplayName & "'")
        OnChanged()
    End Sub

#End Region

#Region " Merging Everything Into One Import "

    ''' <summary>Puts everything that is imported and everything that was drawn by
    ''' hand into one single import for the given file. This is used when a GIS
    ''' import is exported. The old imports are replaced by the merged one.</summary>
    Friend Shared Sub MergeAllInto(filePath As String, format As GisImportFormat,
                                   drawnRoutes As IEnumerable(Of GMapRoute),
                                   drawnWaypoints As IEnumerable(Of GMapMarker))
        Try
            ' The merged import collects the items of every import, hidden ones included, in
            ' import order, and then adds the hand-drawn routes and waypoints after them. The item
            ' objects are shared, not copied.
            Dim mergedSession As New GisImport(filePath, format)
            For Each session In _imports
                mergedSession.Routes.AddRange(session.Routes)
                mergedSession.Polygons.AddRange(session.Polygons)
                mergedSession.Waypoints.AddRange(session.Waypoints)
                mergedSession.TrackLabels.AddRange(session.TrackLabels)
            Next
            If drawnRoutes IsNot Nothing Then mergedSession.Routes.AddRange(drawnRoutes)
            If drawnWaypoints IsNot Nothing Then mergedSession.Waypoints.AddRange(drawnWaypoints)

            ' The old imports are dropped without disposing anything, because their items now
            ' belong to the merged import. Any import that was still loading stops receiving
            ' items.
            _imports.Clear()
            _current = Nothing
            _imports.Add(mergedSession)
            Log("GisImportRegistry: Merged everything on the map into one import for '" &
                mergedSession.DisplayName & "' (" & mergedSession.ItemCount.ToString() & " items)")
        Catch ex As Exception
            Log("!!Error in GisImportRegistry.MergeAllInto: " & ex.Message)
        End Try

        ' Changed is raised even when the merge failed and was only logged.
        OnChanged()
    End Sub

#End Region

#Region " Removing Items "

    ''' <summary>Takes an import away completely, no matter whether it is
    ''' visible or hidden. The strokes and fills of its routes and polygons
    ''' are disposed as well.</summary>
    ''' <returns>The markers that were taken off the map, so that the caller can
    ''' deal with them later.</returns>
    Friend Shared Function Remove(session As GisImport) As List(Of GMapMarker)
        ' The result is never Nothing. When the session is Nothing, an empty list comes back.
        Dim removedMarkers As New List(Of GMapMarker)
        If session Is Nothing Then Return removedMarkers

        Try
            Dim mapOverlay = Main.routesOverlay
            ' The overlay removals also run for hidden imports whose items are already off the
            ' map; those removals simply find nothing to take away.
            For Each route In session.Routes
                mapOverlay.Routes.Remove(route)
                ' The pen is disposed after the route has left the overlay, so the map does not
                ' draw with a disposed stroke. Markers are not disposed; they are handed to the
                ' caller instead.
                route.Stroke?.Dispose()
            Next
            For Each polygon In session.Polygons
                mapOverlay.Polygons.Remove(polygon)
                polygon.Stroke?.Dispose()
                polygon.Fill?.Dispose()
            Next
            For Each marker In session.Waypoints.Concat(session.TrackLabels)
                mapOverlay.Markers.Remove(marker)
                removedMarkers.Add(marker)
            Next
            ' The item count is logged before the lists are cleared below, so it still shows the
            ' real number.
            Log("GisImportRegistry: Removed import '" & session.DisplayName &
                "' (" & session.ItemCount.ToString() & " items)")
        Catch ex As Exception
            Log("!!Error in GisImportRegistry.Remove: " & ex.Message)
        End Try

        ' These steps are outside the Try, so the import leaves the registry even if an overlay
        ' step failed.
        session.Routes.Clear()
        session.Polygons.Clear()
        session.Waypoints.Clear()
        session.TrackLabels.Clear()
        _imports.Remove(session)
        If _current Is session Then _current = Nothing

        Main.MapControl1.Invalidate()
        OnChanged()
        Return removedMarkers
    End Function

    ''' <summary>Forgets all imports. The strokes and fills of hidden imports are
    ''' disposed here, because those items are not on the map.</summary>
    ''' <returns>The waypoints and track labels of the hidden imports, so that the
    ''' caller can deal with them later.</returns>
    Friend Shared Function Reset() As List(Of GMapMarker)
        ' Visible imports are skipped here. Their items stay on the overlay, because this method
        ' does not remove anything from the map.
        Dim removedMarkers As New List(Of GMapMarker)
        Try
            For Each session In _imports
                If session.IsHidden Then
                    ' The hidden items are not on the map at all, so their
                    ' strokes have to be disposed here.
                    For Each route In session.Routes : route.Stroke?.Dispose() : Next
                    For Each polygon In session.Polygons : polygon.Stroke?.Dispose() : polygon.Fill?.Dispose() : Next
                    removedMarkers.AddRange(session.Waypoints)
                    removedMarkers.AddRange(session.TrackLabels)
                End If
            Next
        Catch ex As Exception
            Log("!!Error in GisImportRegistry.Reset: " & ex.Message)
        End Try
        ' The registry is emptied even if disposing failed, so the state after Reset is always no
        ' imports and no current import.
        _imports.Clear()
        _current = Nothing
        OnChanged()
        Return removedMarkers
    End Function

#End Region

End Class
