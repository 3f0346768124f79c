Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.Projections

''' <summary>
''' Supplies GMap.NET with raster basemap tiles from the cartocdn light_all style, and the map
''' control calls GetTileImage once for each visible tile.
''' </summary>
Public Class CartoPositronProvider
    Inherits GMapProvider

    Public Shared ReadOnly Instance As New CartoPositronProvider()
    Private Shared ReadOnly Subdomains As String = "abcd"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' GMap.NET tells providers apart by this Guid, so it must stay fixed and differ from the Guids
    ''' of the other Carto and Esri providers.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("6f5a2d3e-1b4c-4e8a-9f7d-2c0a5b3e8d1f")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Carto Positron"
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
        ' Rotates requests across hosts a to d by tile position. For example, X=2 and Y=2 give 4
        ' Mod 4 = 0, which picks host a.
        Dim subdomain As Char = Subdomains(CInt((pos.X + pos.Y) Mod 4))
        Dim url As String =
                String.Format("https://{0}.basemaps.cartocdn.com/light_all/{1}/{2}/{3}.png?key={4}",
                              subdomain, zoom, pos.X, pos.Y, My.Settings.mapCartoApiKey)
        Return GetTileImageUsingHttp(url)
    End Function

End Class
