Imports GMap.NET

''' <summary>
''' A composite base map combining ESRI World Topo Map (for terrain) and OpenAIP
''' (for aviation data). The drawing order follows GMap.NET's Overlays array: index 0
''' is drawn first as the base map, subsequent entries are drawn on top.
''' </summary>
Public Class OpenAipTopoProvider
    Inherits MapProviders.GMapProvider

    ''' <summary>
    ''' Shared single instance, used wherever this composite is selected.
    ''' </summary>
    Public Shared ReadOnly Instance As New OpenAipTopoProvider()

    Public Overrides ReadOnly Property Id As Guid
        Get
            ' Keep stable, as GMap.NET identifies the provider by this Guid.
            Return New Guid("b2f4d8a1-53e7-4c90-b127-e4a3c7f61d82")
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String
        Get
            Return "OpenAIP + World Topo Map"
        End Get
    End Property

    Public Overrides ReadOnly Property Projection As PureProjection
        Get
            Return Projections.MercatorProjection.Instance
        End Get
    End Property

    Public Overrides ReadOnly Property Overlays As MapProviders.GMapProvider()
        Get
            ' Order matters: topographic terrain first as the base, aviation data drawn over it.
            Return New MapProviders.GMapProvider() {
                MapProviders.ArcGIS_World_Topo_MapProvider.Instance,
                OpenAipProvider.Instance
            }
        End Get
    End Property

    ''' <summary>
    ''' This provider supplies no imagery itself. Tiles come from the Overlays entries.
    ''' </summary>
    Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
        Return Nothing
    End Function

End Class
