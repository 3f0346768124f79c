' Supplies OpenAIP aviation tiles to GMap.NET as a single-layer Mercator map provider. Each tile
' URL is built from the zoom, the tile coordinates and the configured API key, and the tile is
' fetched over HTTP.
Imports GMap.NET

''' <summary>
''' Map provider for the OpenAIP aviation data tiles.
''' The API key is read from the mapOpenAipApiKey setting.
''' </summary>
Public Class OpenAipProvider
    Inherits MapProviders.GMapProvider

    ''' <summary>
    ''' OpenAipTopoProvider reuses this shared instance as its top overlay.
    ''' </summary>
    Public Shared ReadOnly Instance As New OpenAipProvider()

    Private Shared ReadOnly Subdomains As String = "abc"

    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("7e4b1f3a-92d5-4c8e-b016-f3a2d9e58c01")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "OpenAIP"
        End Get
    End Property

    Public Overrides ReadOnly Property Projection As PureProjection
        Get
            Return Projections.MercatorProjection.Instance
        End Get
    End Property

    Public Overrides ReadOnly Property Overlays As MapProviders.GMapProvider()
        Get
            ' Returning itself as the only overlay makes the map draw just this provider's tiles.
            Return New MapProviders.GMapProvider() {Me}
        End Get
    End Property

    Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
        ' The tile's x + y modulo 3 spreads requests across subdomains a, b and c. For example,
        ' tile (5,7) gives 12 mod 3 = 0, which selects "a".
        Dim server As Char = Subdomains(CInt((pos.X + pos.Y) Mod 3))
        ' The key is read on every tile request, so a changed setting applies to the tiles fetched
        ' after the change.
        Dim apiKey As String = My.Settings.mapOpenAipApiKey
        Dim url As String = String.Format("https://{0}.api.tiles.openaip.net/api/data/openaip/{1}/{2}/{3}.png?apiKey={4}",
                                          server, zoom, pos.X, pos.Y, apiKey)
        Return GetTileImageUsingHttp(url)
    End Function

End Class
