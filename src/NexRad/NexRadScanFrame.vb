Namespace NexRad
''' <summary>
''' One NEXRAD scan's worth of tile state: the rendered tiles, the tiles
''' still pending and the times before which a tile must not be retried.
''' </summary>
Friend NotInheritable Class NexRadScanFrame

    ''' <summary>
    ''' The scan time is fixed at construction, and the three collections start empty. Callers hold
    ''' them by reference and mutate them directly; the frame only reads them in its two checks.
    ''' </summary>
    Public ReadOnly Property ScanTimeUtc As DateTime
    Public ReadOnly Property Tiles As Dictionary(Of String, Bitmap)
    Public ReadOnly Property Pending As HashSet(Of String)
    Public ReadOnly Property RetryNotBeforeUtc As Dictionary(Of String, DateTime)

    Public Sub New(scanTimeUtc As DateTime)
        Me.ScanTimeUtc = scanTimeUtc
        Me.Tiles = New Dictionary(Of String, Bitmap)()
        Me.Pending = New HashSet(Of String)()
        Me.RetryNotBeforeUtc = New Dictionary(Of String, DateTime)()
    End Sub

    ''' <summary>
    ''' Returns true if every key in <paramref name="requiredKeys"/> has a
    ''' rendered bitmap in this frame.
    ''' </summary>
    Public Function HasAllTiles(requiredKeys As IList(Of String)) As Boolean
        ' Stops at the first key with no bitmap. An empty key list returns True.
        For Each key As String In requiredKeys
            If Not Tiles.ContainsKey(key) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns true if a tile at <paramref name="key"/> is not present, not
    ''' already pending, and not covered by a future retry-notBefore window.
    ''' </summary>
    Public Function CanQueue(key As String, nowUtc As DateTime) As Boolean
        ' A key can be queued only when it is neither rendered nor already pending.
        If Tiles.ContainsKey(key) OrElse Pending.Contains(key) Then Return False
        Dim notBefore As DateTime
        ' A recorded retry time blocks the key only while nowUtc is strictly earlier. For example,
        ' a notBefore of t+5s blocks at t+4s and allows at t+5s. A key with no entry is never
        ' blocked here.
        If RetryNotBeforeUtc.TryGetValue(key, notBefore) AndAlso nowUtc < notBefore Then Return False
        Return True
    End Function

End Class
End Namespace
