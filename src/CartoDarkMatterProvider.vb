Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.Projections

''' <summary>
''' Supplies GMap.NET with raster basemap tiles from the cartocdn dark_all style, and the map
''' control calls GetTileImage once for each visible tile.
''' </summary>
Public Class CartoDarkMatterProvider
    Inherits GMapProvider

    Public Shared ReadOnly Instance As New CartoDarkMatterProvider()
    Private Shared ReadOnly Subdomains As String = "abcd"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' GMap.NET tells providers apart by this Guid, so it must stay fixed and differ from every
    ''' other provider's.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("b3c7e1f5-2a4d-4b8e-9c0f-1d3e5f7a9b2c")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Carto DarkMatter"
        End Get
    End Property

    Public Overrides ReadOnly Property Projection As PureProjection
        Get
            Return MercatorProjection.Instance
        End Get
    End Property

    ''' <summary>
    ''' Returning only itself makes this provider draw as a single layer with nothing stacked on top
    ''' of it.
    ''' </summary>
    Public Overrides ReadOnly Property Overlays As GMapProvider()
        Get
            Return New GMapProvider() {Me}
        End Get
    End Property

    Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
        ' Spreads requests over the four subdomains by tile position. For example, X=5 and Y=2
        ' give 7 Mod 4 = 3, which picks host d.
        Dim subdomain As Char = Subdomains(CInt((pos.X + pos.Y) Mod 4))
        Dim url As String =
                String.Format("https://{0}.basemaps.cartocdn.com/dark_all/{1}/{2}/{3}.png?key={4}",
                              subdomain, zoom, pos.X, pos.Y, My.Settings.mapCartoApiKey)
        Return GetTileImageUsingHttp(url)
    End Function

End Class
