''' <summary>
'''   Everything Send My Weather needs to know about the TNCs and the station
'''   settings, gathered into one structure that is easy to verify with a
'''   unit test.
''' </summary>
Friend NotInheritable Class WeatherSendContext
    Property IsWeatherEnabled As Boolean
    Property IsSeparateStation As Boolean
    ''' <summary>
    ''' The default of "" means the send rules receive an empty string rather than Nothing when no
    ''' callsign is set.
    ''' </summary>
    Property WeatherCallsign As String = ""
    Property Reading As LocalWeatherReading
    Property HasPasscode As Boolean
    Property IsAprsIsBeaconOn As Boolean

    ''' <summary>
    ''' The list starts empty. GetTnc returns Nothing for any number it doesn't hold, and the panel
    ''' then hides that TNC's box.
    ''' </summary>
    Property Tncs As New List(Of WeatherSendTnc)

End Class
