Imports System.Drawing

Namespace NexRad

''' <summary>
''' Holds radar scan frames in ascending scan-time order, newest last. Each frame owns tile bitmaps
''' keyed "zoom/x/y", plus pending and retry bookkeeping. ApplyScanTimes reconciles the list with
''' reported times and reuses frames whose time matches, so their loaded tiles survive.
''' GetCompleteFrames selects the frames that have every required tile, and DropOtherZoomTiles and
''' PruneOutside shed tiles after a zoom change or a pan. Every method that removes bitmaps appends
''' them to the caller's discarded list instead of disposing them, so the caller decides when to
''' release them.
''' </summary>
Friend NotInheritable Class NexRadFrameSet

    Private ReadOnly _frames As New List(Of NexRadScanFrame)()

    Public ReadOnly Property Frames As List(Of NexRadScanFrame)
        Get
            Return _frames
        End Get
    End Property

    Public ReadOnly Property Newest As NexRadScanFrame
        Get
            ' The last item is the newest because ApplyScanTimes always rebuilds the list in
            ' ascending time order.
            Return If(_frames.Count = 0, Nothing, _frames(_frames.Count - 1))
        End Get
    End Property

    Public Function Contains(frame As NexRadScanFrame) As Boolean
        Return frame IsNot Nothing AndAlso _frames.Contains(frame)
    End Function

    Public Function GetFrameBefore(frame As NexRadScanFrame) As NexRadScanFrame
        Dim index = _frames.IndexOf(frame)
        ' IndexOf gives -1 for a frame that is not in the list, and index 0 has no predecessor, so
        ' both cases return Nothing.
        Return If(index > 0, _frames(index - 1), Nothing)
    End Function

    Public Function ApplyScanTimes(scanTimes As IList(Of Date), windowSize As Integer, discarded As List(Of Bitmap)) As Boolean
        ' Sorting a copy leaves the caller's list in its original order.
        Dim times As New List(Of Date)(scanTimes)
        times.Sort()
        Dim unique As New List(Of Date)(times.Count)

        For Each time In times
            ' After sorting, duplicates sit next to each other, so comparing with the last kept
            ' time is enough: 10:00, 10:00, 10:05 yields two times.
            If unique.Count = 0 OrElse unique(unique.Count - 1) <> time Then unique.Add(time)
        Next

        ' A window of zero or less still keeps one frame. With 8 unique times and a window of 6,
        ' the range starts at index 2.
        Dim retained = Math.Max(1, windowSize)
        Dim desired = If(unique.Count > retained, unique.GetRange(unique.Count - retained, retained), unique)
        ' A change in count marks the set as changed, and so does creating or dropping any frame
        ' below.
        Dim changed = desired.Count <> _frames.Count
        Dim rebuilt As New List(Of NexRadScanFrame)(desired.Count)

        For Each time In desired
            Dim frame As NexRadScanFrame = Nothing

            For Each existing In _frames
                If existing.ScanTimeUtc = time Then
                    frame = existing
                    Exit For
                End If
            Next

            If frame Is Nothing Then
                frame = New NexRadScanFrame(time)
                changed = True
            End If

            rebuilt.Add(frame)
        Next

        For Each frame In _frames
            ' Frames missing from the rebuilt list have aged out of the window, so their bitmaps
            ' go to discarded.
            If Not rebuilt.Contains(frame) Then
                ReleaseTiles(frame, discarded)
                changed = True
            End If
        Next

        _frames.Clear()
        _frames.AddRange(rebuilt)
        Return changed
    End Function

    Public Sub Clear(discarded As List(Of Bitmap))
        For Each frame In _frames
            ReleaseTiles(frame, discarded)
        Next

        _frames.Clear()
    End Sub

    Public Function GetCompleteFrames(requiredKeys As IList(Of String), Optional maxCount As Integer = Integer.MaxValue) As List(Of NexRadScanFrame)
        Dim complete As New List(Of NexRadScanFrame)(_frames.Count)

        For Each frame In _frames
            If frame.HasAllTiles(requiredKeys) Then complete.Add(frame)
        Next

        ' Drops the oldest complete frames. With 5 complete and maxCount 3, the first 2 are
        ' removed. A maxCount of 0 still leaves the newest one.
        If complete.Count > maxCount Then complete.RemoveRange(0, complete.Count - Math.Max(1, maxCount))
        Return complete
    End Function

    Public Sub DropOtherZoomTiles(zoom As Integer, discarded As List(Of Bitmap))
        ' The trailing slash keeps zoom 7 from matching keys that begin "70/".
        Dim prefix = zoom.ToString(Globalization.CultureInfo.InvariantCulture) & "/"

        For Each frame In _frames
            ' Keys are gathered first because removing from the dictionary while enumerating its
            ' keys would throw.
            Dim stale As New List(Of String)()

            For Each key In frame.Tiles.Keys
                If Not key.StartsWith(prefix, StringComparison.Ordinal) Then stale.Add(key)
            Next

            For Each key In stale
                discarded.Add(frame.Tiles(key))
                frame.Tiles.Remove(key)
            Next

            ' Pending and retry state is cleared on every frame, including tiles at the current
            ' zoom.
            frame.Pending.Clear()
            frame.RetryNotBeforeUtc.Clear()
        Next
    End Sub

    Public Sub PruneOutside(zoom As Integer, xMin As Integer, xMax As Integer, yMin As Integer, yMax As Integer, margin As Integer, discarded As List(Of Bitmap))
        Dim prefix = zoom.ToString(Globalization.CultureInfo.InvariantCulture) & "/"

        For Each frame In _frames
            Dim stale As New List(Of String)()

            For Each key In frame.Tiles.Keys
                Dim x, y As Integer

                If key.StartsWith(prefix, StringComparison.Ordinal) AndAlso TryParseTileKey(key, x, y) Then
                    ' The margin widens the kept range: with xMin 10 and margin 2, x 8 is kept and
                    ' x 7 is dropped. Keys at other zooms, or ones that fail to parse, are never
                    ' removed here.
                    If x < xMin - margin OrElse x > xMax + margin OrElse y < yMin - margin OrElse y > yMax + margin Then stale.Add(key)
                End If
            Next

            For Each key In stale
                discarded.Add(frame.Tiles(key))
                frame.Tiles.Remove(key)
            Next
        Next
    End Sub

    Private Shared Sub ReleaseTiles(frame As NexRadScanFrame, discarded As List(Of Bitmap))
        discarded.AddRange(frame.Tiles.Values)
        frame.Tiles.Clear()
        frame.Pending.Clear()
        frame.RetryNotBeforeUtc.Clear()
    End Sub

    Private Shared Function TryParseTileKey(key As String, ByRef x As Integer, ByRef y As Integer) As Boolean
        Dim parts = key.Split("/"c)
        Return parts.Length = 3 AndAlso
            Integer.TryParse(parts(1), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, x) AndAlso
            Integer.TryParse(parts(2), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, y)
    End Function

End Class

End Namespace
