' Stand-in for GMap.NET, written for PinPoint from the calls the program makes: the tile provider
' base class, the provider list with the built-in providers the program names (name and id only),
' and the Mercator projection they all use.
Imports System.IO
Imports System.Net
Imports GMap.NET.Projections

Namespace Global.GMap.NET.MapProviders

    ''' <summary>A source of map tiles. PinPoint's providers override the five MustOverride members.</summary>
    Public MustInherit Class GMapProvider
        Protected Sub New()
        End Sub

        Public MustOverride ReadOnly Property Id As Guid
        Public MustOverride ReadOnly Property Name As String
        Public MustOverride ReadOnly Property Projection As PureProjection
        ''' <summary>The layers drawn for this provider, bottom first.</summary>
        Public MustOverride ReadOnly Property Overlays As GMapProvider()
        Public MustOverride Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage

        ''' <summary>Sent with every tile request.</summary>
        Public Shared Property UserAgent As String = "GMap.NET"
        ''' <summary>Names the cache's language folder.</summary>
        Public Shared ReadOnly Property LanguageStr As String = "en"

        ''' <summary>
        ''' Downloads one tile with an HTTP GET. Nothing when the request fails (no network, an error
        ''' status, a time-out) or the answer is not a picture.
        ''' </summary>
        Protected Function GetTileImageUsingHttp(url As String) As PureImage
            Try
                Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
                request.UserAgent = UserAgent
                request.Timeout = 15000
                request.ReadWriteTimeout = 15000
                Using response = DirectCast(request.GetResponse(), HttpWebResponse),
                      body = response.GetResponseStream(), buffer As New MemoryStream()
                    body.CopyTo(buffer)
                    If response.StatusCode <> HttpStatusCode.OK OrElse buffer.Length = 0 OrElse
                       Not If(response.ContentType, "").StartsWith("image", StringComparison.OrdinalIgnoreCase) Then Return Nothing
                    Return New HttpTileImage(buffer.ToArray())
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The provider list and combo box show providers by Name.</summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public NotInheritable Class GMapProviders
        Private Sub New()
        End Sub

        ''' <summary>Draws no tiles; the map shows only its empty-tile colour.</summary>
        Public Shared ReadOnly EmptyProvider As GMapProvider = New NamedProvider("None", New Guid("850b83b9-3434-4ccd-8c85-973d2cdd30e9"), False)

        ''' <summary>Every provider that can be chosen; the program adds its own at start-up.</summary>
        Public Shared ReadOnly List As New List(Of GMapProvider) From {
            New NamedProvider("OpenStreetMap", New Guid("e65b2004-73ca-44ef-85af-5a8bd1424c78"), True),
            New NamedProvider("GoogleMap", New Guid("8abf4b08-323f-47ac-9db0-7aef11edc567"), True),
            ArcGIS_World_Topo_MapProvider.Instance}
    End Class

    ''' <summary>
    ''' A built-in provider known by name and id only: it downloads nothing, so it shows just the
    ''' tiles already in the cache under its id.
    ''' </summary>
    Friend NotInheritable Class NamedProvider
        Inherits GMapProvider

        Private ReadOnly _name As String
        Private ReadOnly _id As Guid
        Private ReadOnly _layers As GMapProvider()

        Friend Sub New(name As String, id As Guid, hasTiles As Boolean)
            _name = name
            _id = id
            _layers = If(hasTiles, New GMapProvider() {Me}, New GMapProvider() {})
        End Sub

        Public Overrides ReadOnly Property Id As Guid
            Get
                Return _id
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public Overrides ReadOnly Property Projection As PureProjection
            Get
                Return MercatorProjection.Instance
            End Get
        End Property

        Public Overrides ReadOnly Property Overlays As GMapProvider()
            Get
                Return _layers
            End Get
        End Property

        Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
            Return Nothing
        End Function
    End Class

    ''' <summary>Built-in topographic base map (name and id only), a layer of OpenAipTopoProvider.</summary>
    Public Class ArcGIS_World_Topo_MapProvider
        Inherits GMapProvider

        Public Shared ReadOnly Instance As New ArcGIS_World_Topo_MapProvider()

        Private Sub New()
        End Sub

        Public Overrides ReadOnly Property Id As Guid
            Get
                Return New Guid("16062e3d-6078-47a4-a7fe-2fc233679bbf")
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                Return "ArcGIS_World_Topo_Map"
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

        Public Overrides Function GetTileImage(pos As GPoint, zoom As Integer) As PureImage
            Return Nothing
        End Function
    End Class

End Namespace

Namespace Global.GMap.NET.Projections

    ''' <summary>
    ''' Web Mercator on 256-pixel tiles: at zoom z the world is 256 * 2^z pixels square, x grows
    ''' east from 180 W and y grows south from about 85.05 N.
    ''' </summary>
    Public Class MercatorProjection
        Inherits PureProjection

        Public Shared ReadOnly Instance As New MercatorProjection()

        Friend Const TileSize As Integer = 256
        Friend Const MaxLatitude As Double = 85.0511287798066

        Private Sub New()
        End Sub

        Friend Shared Function MapSize(zoom As Integer) As Double
            Return TileSize * Math.Pow(2, zoom)
        End Function

        ''' <summary>Global pixel of a point at a zoom (latitude clamped to the square world).</summary>
        Friend Shared Sub ToPixel(point As PointLatLng, zoom As Integer, ByRef x As Double, ByRef y As Double)
            Dim size = MapSize(zoom)
            Dim sinLat = Math.Sin(Math.Max(-MaxLatitude, Math.Min(MaxLatitude, point.Lat)) * Math.PI / 180)
            x = (point.Lng + 180) / 360 * size
            y = (0.5 - Math.Log((1 + sinLat) / (1 - sinLat)) / (4 * Math.PI)) * size
        End Sub

        ''' <summary>The point at a global pixel; pixels outside the world are clamped to its edge.</summary>
        Friend Shared Function FromPixel(x As Double, y As Double, zoom As Integer) As PointLatLng
            Dim size = MapSize(zoom)
            Dim fx = Math.Max(0, Math.Min(size, x)) / size
            Dim fy = Math.Max(0, Math.Min(size, y)) / size
            Dim lat = 90 - 360 * Math.Atan(Math.Exp((fy - 0.5) * 2 * Math.PI)) / Math.PI
            Return New PointLatLng(lat, fx * 360 - 180)
        End Function
    End Class

End Namespace
