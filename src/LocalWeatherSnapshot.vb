''' <summary>
''' Immutable holder that pairs a state with a reading and a problem text, all set once in the
''' constructor and exposed only through read-only properties.
''' </summary>
Friend NotInheritable Class LocalWeatherSnapshot
    Private _State As LocalWeatherState
    Private _Reading As LocalWeatherReading
    Private _Problem As String
    Friend Sub New(ByVal state As LocalWeatherState, ByVal reading As LocalWeatherReading, ByVal problem As String)
        _State = state
        _Reading = reading
        _Problem = problem
    End Sub
    Public ReadOnly Property State As LocalWeatherState
        Get
            Return _State
        End Get
    End Property
    Public ReadOnly Property Reading As LocalWeatherReading
        Get
            Return _Reading
        End Get
    End Property
    Public ReadOnly Property Problem As String
        Get
            Return _Problem
        End Get
    End Property
End Class
