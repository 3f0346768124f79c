''' <summary>
''' What one fetch from a source gave: the aircraft, how many requests it took, and a notice for
''' the user that is "" when there is nothing to tell.
''' </summary>
Public NotInheritable Class AdsbFetchResult
    Public ReadOnly Property Aircraft As New List(Of AdsbAircraft)()
    Public Property Notice As String = String.Empty
    Public Property RequestCount As Integer
End Class
