' Supplies OpenTopoMap tiles to GMap.NET as a single-layer Mercator map provider. Each tile URL is
' built from the zoom and tile coordinates, and the tile is fetched over HTTP.
Imports GMap.NET

Public Class OpenTopoMapProvider
    Inherits MapProviders.GMapProvider

    Public Shared ReadOnly Instance As New OpenTopoMapProvider()

    Private Shared ReadOnly Subdomains As String = "abc"

    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("c9d2e4f6-3b5a-4c7e-8d1f-2a4b6c8e0f1d")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "OpenTopoMap"
        End Get
    End Property

    Public Overrides ReadOnly Property Projection As PureProjection
        Get
            Return Projections.MercatorProjection.Instance
        End Get
    End Property

    Public Overrides ReadOnly Property Overlays As MapProviders.GMapProvider()
        Get
            ' Returning itself as the only overlay makes the map draw just these tiles.
            Return New MapProviders.GMapProvider() {Me}
        End Get
    End Property

    Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
        ' The x + y modulo 3 rotation picks a subdomain. For example, tile (4,4) gives 8 mod 3 =
        ' 2, which selects "c".
        Dim server As Char = Subdomains(CInt((pos.X + pos.Y) Mod 3))
        Dim url As String = String.Format("https://{0}.tile.opentopomap.org/{1}/{2}/{3}.png",
                                          server, zoom, pos.X, pos.Y)
        Return GetTileImageUsingHttp(url)
    End Function

End Class
