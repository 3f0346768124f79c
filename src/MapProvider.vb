' Four GMap.NET tile providers fetch Stamen map styles over HTTP, and callers reach each one
' through its Shared Instance. GMap.NET calls GetTileImage with a tile position and zoom level.
' The provider builds a zoom/x/y PNG address for its style, appends the API key read from the
' application settings, and leaves the download to the base class. All four classes use the
' Mercator projection and list only themselves as overlays. They differ only in Id, Name and the
' style segment of the address.
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.Projections
Public Class StamenTerrainProvider
    Inherits GMapProvider
    ''' <summary>
    ''' The single shared object for this style, so callers can assign the same provider wherever a
    ''' map needs it rather than creating new ones.
    ''' </summary>
    Public Shared ReadOnly Instance As New StamenTerrainProvider()

    ''' <summary>
    ''' A fixed Guid that tells this provider apart from the others GMap.NET knows about, so each
    ''' class returns a different value and it must not change between runs.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("c4d5e6f7-a8b9-4c0d-1e2f-3a4b5c6d7e8f")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Stamen Terrain"
        End Get
    End Property

    ''' <summary>
    ''' The zoom/x/y tile numbering in the request address assumes the Web Mercator grid that this
    ''' projection supplies.
    ''' </summary>
    Public Overrides ReadOnly Property Projection As PureProjection
        Get
            Return MercatorProjection.Instance
        End Get
    End Property

    ''' <summary>
    ''' GMap.NET draws the tiles of every provider in this array in turn, and listing only this
    ''' provider gives a single layer with no base map beneath it.
    ''' </summary>
    Public Overrides ReadOnly Property Overlays As GMapProvider()
        Get
            Return New GMapProvider() {Me}
        End Get
    End Property

    Public Overrides Function GetTileImage(ByVal pos As GPoint, ByVal zoom As Integer) As PureImage

        ' The zoom comes first, then the column and row, so zoom 3 at position (4, 2) asks for the
        ' path 3/4/2.png. The key is read from settings on every call, so a changed setting takes
        ' effect on the next tile fetched.
        Dim url As String = String.Format("https://tiles.stadiamaps.com/tiles/stamen_terrain/{0}/{1}/{2}.png?api_key={3}", zoom, pos.X, pos.Y, My.Settings.mapStadiaMapsAPIKey)
        Return MyBase.GetTileImageUsingHttp(url)

    End Function

End Class

Public Class StamenTonerLiteProvider
    Inherits GMapProvider
    Public Shared ReadOnly Instance As New StamenTonerLiteProvider()
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("a2b3c4d5-e6f7-4a8b-9c0d-1e2f3a4b5c6d")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Stamen Toner Lite"
        End Get
    End Property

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

    Public Overrides Function GetTileImage(ByVal pos As GPoint, ByVal zoom As Integer) As PureImage
        Dim url As String = String.Format("https://tiles.stadiamaps.com/tiles/stamen_toner_lite/{0}/{1}/{2}.png?api_key={3}", zoom, pos.X, pos.Y, My.Settings.mapStadiaMapsAPIKey)
        Return MyBase.GetTileImageUsingHttp(url)
    End Function

End Class

Public Class StamenTonerProvider
    Inherits GMapProvider
    Public Shared ReadOnly Instance As New StamenTonerProvider()
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("f1a2b3c4-d5e6-4f7a-8b9c-0d1e2f3a4b5c")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Stamen Toner"
        End Get
    End Property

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

    Public Overrides Function GetTileImage(ByVal pos As GPoint, ByVal zoom As Integer) As PureImage

        Dim url As String = String.Format("https://tiles.stadiamaps.com/tiles/stamen_toner/{0}/{1}/{2}.png?api_key={3}", zoom, pos.X, pos.Y, My.Settings.mapStadiaMapsAPIKey)
        Return MyBase.GetTileImageUsingHttp(url)

    End Function

End Class


Public Class StamenTonerBlackliteProvider
    Inherits GMapProvider
    Public Shared ReadOnly Instance As New StamenTonerBlackliteProvider()
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("b3c4d5e6-f7a8-4b9c-0d1e-2f3a4b5c6d7e")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "Stamen Toner Blacklite"
        End Get
    End Property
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

    Public Overrides Function GetTileImage(ByVal pos As GPoint, ByVal zoom As Integer) As PureImage

        ' This request uses the stamen_toner_background style segment; the rest of the method
        ' matches the other providers.
        Dim url As String = String.Format("https://tiles.stadiamaps.com/tiles/stamen_toner_background/{0}/{1}/{2}.png?api_key={3}", zoom, pos.X, pos.Y, My.Settings.mapStadiaMapsAPIKey)
        Return MyBase.GetTileImageUsingHttp(url)
    End Function
End Class
