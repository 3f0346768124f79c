''' <summary>
''' Reads aircraft over the internet from the public API of adsb.lol. Like AdsbFiSource it asks
''' for all the aircraft within a radius in nautical miles around a position, or for all the
''' aircraft showing a given squawk code.
''' </summary>
Public NotInheritable Class AdsbLolSource
    Inherits AdsbOnlineSource

    ''' <summary>The root address of the adsb.lol API.</summary>
    Private Const BaseUrl As String = "https://api.adsb.lol/v2/"

    Public Overrides ReadOnly Property Name As String
        Get
            Return "adsb.lol"
        End Get
    End Property

    ''' <summary>
    ''' Example: "51.5", "-0.1" and 25 give BaseUrl + "point/51.5/-0.1/25".
    ''' </summary>
    Protected Overrides Function BuildAreaUrl(latitude As String, longitude As String, radiusNm As Integer) As String
        Return BaseUrl + "point/" + latitude + "/" + longitude + "/" + CStr(radiusNm)
    End Function

    ''' <summary>
    ''' For example "7700" gives BaseUrl + "sqk/7700".
    ''' </summary>
    Protected Overrides Function BuildSquawkUrl(squawk As String) As String
        Return BaseUrl + "sqk/" + squawk
    End Function

End Class
