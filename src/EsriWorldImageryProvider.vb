Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.Projections

''' <summary>
''' Supplies GMap.NET with satellite imagery tiles from the ArcGIS World_Imagery tile service.
''' Unlike the Carto providers, it uses one host and sends no key.
''' </summary>
Public Class EsriWorldImageryProvider
    Inherits GMapProvider

    Public Shared ReadOnly Instance As New EsriWorldImageryProvider()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' GMap.NET tells providers apart by this Guid, so it must stay fixed and unique.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("a1b2c3d4-e5f6-4a7b-8c9d-0e1f2a3b4c5d")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "ESRI World Imagery"
        End Get
    End Property

    Public Overrides ReadOnly Property Projection As PureProjection
        Get
            Return MercatorProjection.Instance
        End Get
    End Property

    ''' <summary>
    ''' Returning only itself makes this provider draw as a single layer.
    ''' </summary>
    Public Overrides ReadOnly Property Overlays As GMapProvider()
        Get
            Return New GMapProvider() {Me}
        End Get
    End Property

    Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
        ' The ArcGIS tile path takes zoom, then row (Y), then column (X), so tile X=3, Y=5 at zoom
        ' 4 becomes tile/4/5/3.
        Dim url As String =
            String.Format(
                "https://server.arcgisonline.com/ArcGIS/rest/services/World_Imagery/MapServer/tile/{0}/{1}/{2}",
                zoom, pos.Y, pos.X)
        Return GetTileImageUsingHttp(url)
    End Function

End Class
