Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.Projections

''' <summary>
''' Supplies GMap.NET with raster basemap tiles from the cartocdn Voyager style, and the map control
''' calls GetTileImage once for each visible tile.
''' </summary>
Public Class CartoVoyagerProvider
    Inherits GMapProvider

    Public Shared ReadOnly Instance As New CartoVoyagerProvider()
    Private Shared ReadOnly Subdomains As String = "abcd"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' GMap.NET tells providers apart by this Guid, so it must stay fixed and differ from every
    ''' other provider's.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("e7f3a2b4-8c1d-4e6f-9a0b-3c5d7e9f1a2b")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Carto Voyager"
        End Get
    End Property

    ''' <summary>
    ''' Mercator matches the zoom/x/y tile grid that the URL below addresses.
    ''' </summary>
    Public Overrides ReadOnly Property Projection As PureProjection
        Get
            Return MercatorProjection.Instance
        End Get
    End Property

    Public Overrides ReadOnly Property Overlays As GMapProvider()
        Get
            Return New GMapProvider() {Me}
        End Get
    End Property

    Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
        ' Rotates requests across hosts a to d by tile position. For example, X=6 and Y=3 give 9
        ' Mod 4 = 1, which picks host b.
        Dim subdomain As Char = Subdomains(CInt((pos.X + pos.Y) Mod 4))
        Dim url As String =
            String.Format("https://{0}.basemaps.cartocdn.com/rastertiles/voyager/{1}/{2}/{3}.png?key={4}",
                          subdomain, zoom, pos.X, pos.Y, My.Settings.mapCartoApiKey)
        Return GetTileImageUsingHttp(url)
    End Function

End Class
