Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.Projections

''' <summary>
''' Supplies GMap.NET with tiles of the USGS National Map topographic basemap (USGSTopo). The
''' service covers the United States only; like the ESRI provider it uses one host and no key.
''' </summary>
Public Class UsgsTopoProvider
    Inherits GMapProvider

    Public Shared ReadOnly Instance As New UsgsTopoProvider()

    Public Sub New()
    End Sub

    ''' <summary>
    ''' GMap.NET tells providers apart by this Guid, so it must stay fixed and unique.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Guid
        Get
            Return New Guid("2393007b-eed1-478f-ad14-fdf33b3989a9")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "USGS Topo"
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
        ' The tile path takes zoom, then row (Y), then column (X).
        Dim url As String =
            String.Format(
                "https://basemap.nationalmap.gov/arcgis/rest/services/USGSTopo/MapServer/tile/{0}/{1}/{2}",
                zoom, pos.Y, pos.X)
        Return GetTileImageUsingHttp(url)
    End Function

End Class
