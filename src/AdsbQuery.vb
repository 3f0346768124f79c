''' <summary>
''' What one request to a source asks for: the aircraft within RadiusNauticalMiles of the centre,
''' or, when SquawkCodes holds codes, the aircraft showing those codes anywhere. A new query with
''' nothing set asks a local receiver for everything it hears.
''' </summary>
Public NotInheritable Class AdsbQuery
    Public Property CenterLatitude As Double
    Public Property CenterLongitude As Double
    Public Property RadiusNauticalMiles As Double
    ''' <summary>Empty rather than Nothing, so an area query needs no check.</summary>
    Public Property SquawkCodes As IReadOnlyList(Of String) = New List(Of String)()
End Class
