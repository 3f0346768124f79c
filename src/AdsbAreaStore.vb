Public NotInheritable Class AdsbAreaStore
    Private Const FileName As String = "PinPointAdsbAreas.json"

    Public Const MaxEnabledAreas As Integer = 5

    ''' <summary>
    ''' The store owns this list. Callers only ever receive clones or hand clones in, so their edits
    ''' reach it only through Add or ReplaceAll.
    ''' </summary>
    Private ReadOnly _areas As New List(Of AdsbArea)()
    ''' <summary>
    ''' The flag is set before loading starts, so a missing or unreadable file is never retried and
    ''' the store stays empty for the session.
    ''' </summary>
    Private _isLoaded As Boolean

    Public Event Changed()

    Public Shared Function GetFilePath() As String
        Return DataLocationService.GetFilePath(FileName)
    End Function

    Public Sub EnsureLoaded()
        If _isLoaded Then Return
        _isLoaded = True

        Try
            Dim path As String = GetFilePath()
            If Not IO.File.Exists(path) Then Return

            Dim loaded = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of AdsbArea))(IO.File.ReadAllText(path, System.Text.Encoding.UTF8))
            If loaded Is Nothing Then Return
            For Each area As AdsbArea In loaded
                ' Null entries are dropped silently, as are entries with latitude beyond ±90 or
                ' longitude beyond ±180. Radius is not checked here because Contains clamps it.
                If area IsNot Nothing AndAlso Math.Abs(area.Latitude) <= 90 AndAlso Math.Abs(area.Longitude) <= 180 Then
                    ' Entries saved without an Id get a new one here.
                    If String.IsNullOrEmpty(area.Id) Then area.Id = Guid.NewGuid().ToString("N")
                    _areas.Add(area)
                End If
            Next
        Catch ex As Exception
            ' Read and parse errors are logged rather than thrown.
            functions.Log("AdsbAreaStore.EnsureLoaded failed (starting with no areas): " & ex.Message)
        End Try
    End Sub

    Public Function GetAreas() As List(Of AdsbArea)
        EnsureLoaded()
        Return _areas.Select(Function(area) area.Clone()).ToList()
    End Function

    Public Function GetEnabledAreas() As List(Of AdsbArea)
        ' Filters the clones, so the results are detached from the store as well.
        Return GetAreas().Where(Function(area) area.IsEnabled).ToList()
    End Function

    Public Sub Add(ByVal area As AdsbArea)
        EnsureLoaded()
        _areas.Add(area.Clone())
        SaveAndNotify()
    End Sub

    Public Sub ReplaceAll(ByVal areas As IEnumerable(Of AdsbArea))
        EnsureLoaded()
        _areas.Clear()
        For Each area In areas
            _areas.Add(area.Clone())
        Next
        SaveAndNotify()
    End Sub

    ''' <summary>
    ''' Changed is raised even when Save failed, because Save swallows its errors. Listeners then
    ''' see the in-memory list.
    ''' </summary>
    Private Sub SaveAndNotify()
        Save()
        RaiseEvent Changed()
    End Sub

    Public Sub Save()
        Try
            Dim path As String = GetFilePath()
            ' The full JSON goes to a side file first, so a failure while serialising or writing
            ' leaves the previous file intact.
            Dim temporaryPath As String = path & ".tmp"
            Dim json As String = Newtonsoft.Json.JsonConvert.SerializeObject(_areas, Newtonsoft.Json.Formatting.Indented)
            IO.File.WriteAllText(temporaryPath, json, System.Text.Encoding.UTF8)
            ' The old file is deleted first because File.Move in .NET Framework will not overwrite
            ' an existing target.
            If IO.File.Exists(path) Then IO.File.Delete(path)
            IO.File.Move(temporaryPath, path)
        Catch ex As Exception
            functions.Log("AdsbAreaStore.Save failed: " & ex.Message)
        End Try
    End Sub
End Class
