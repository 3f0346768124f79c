Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Reads aircraft over the internet from the public open data service at adsb.fi.
''' It asks for all the aircraft within a radius in nautical miles around a position,
''' or for all the aircraft showing a given squawk code.
''' </summary>
Public NotInheritable Class AdsbFiSource
    Inherits AdsbOnlineSource


    ''' <summary>The root address of the adsb.fi open data service.</summary>
    Private Const BaseUrl As String = "https://opendata.adsb.fi/api/v2/"

    ''' <summary>
    ''' This is the label used for this source.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "adsb.fi"
        End Get
    End Property

    ''' <summary>
    ''' Calls are kept at least 10 seconds apart, even if a shorter interval is set.
    ''' </summary>
    Public Overrides ReadOnly Property MinimumIntervalSeconds As Integer
        Get
            Return 10
        End Get
    End Property

    ''' <summary>
    ''' Example: "51.5", "-0.1" and 25 give BaseUrl + "lat/51.5/lon/-0.1/dist/25"; the text is
    ''' inserted as given, with no encoding.
    ''' </summary>
    Protected Overrides Function BuildAreaUrl(latitude As String, longitude As String, radiusNm As Integer) As String
        Return BaseUrl + "lat/" + latitude + "/lon/" + longitude + "/dist/" + CStr(radiusNm)
    End Function

    ''' <summary>
    ''' For example "7700" gives BaseUrl + "sqk/7700".
    ''' </summary>
    Protected Overrides Function BuildSquawkUrl(squawk As String) As String
        Return BaseUrl + "sqk/" + squawk
    End Function

End Class
