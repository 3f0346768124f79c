' Stand-in for GMap.NET, written for PinPoint from the calls the program makes: map coordinates,
' the route base class, the tile memory cache and the GMaps manager.
Imports System.IO
Imports GMap.NET.CacheProviders
Imports GMap.NET.MapProviders

Namespace Global.GMap.NET

    ''' <summary>A latitude and longitude in degrees. A value type, so copies are independent.</summary>
    Public Structure PointLatLng
        Public Sub New(lat As Double, lng As Double)
            Me.Lat = lat
            Me.Lng = lng
        End Sub

        Public ReadOnly Property Lat As Double
        Public ReadOnly Property Lng As Double

        Public Shared Operator =(a As PointLatLng, b As PointLatLng) As Boolean
            Return a.Lat = b.Lat AndAlso a.Lng = b.Lng
        End Operator

        Public Shared Operator <>(a As PointLatLng, b As PointLatLng) As Boolean
            Return Not a = b
        End Operator
    End Structure

    ''' <summary>
    ''' A lat/lng box given by its north-west corner and its size in degrees, as the map's ViewArea
    ''' returns it. The default value (no size) is empty.
    ''' </summary>
    Public Structure RectLatLng
        Friend Sub New(lat As Double, lng As Double, widthLng As Double, heightLat As Double)
            Me.Lat = lat
            Me.Lng = lng
            Me.WidthLng = widthLng
            Me.HeightLat = heightLat
        End Sub

        Public ReadOnly Property Lat As Double
        Public ReadOnly Property Lng As Double
        Public ReadOnly Property WidthLng As Double
        Public ReadOnly Property HeightLat As Double

        Public ReadOnly Property Top As Double
            Get
                Return Lat
            End Get
        End Property

        Public ReadOnly Property Bottom As Double
            Get
                Return Lat - HeightLat
            End Get
        End Property

        Public ReadOnly Property Left As Double
            Get
                Return Lng
            End Get
        End Property

        Public ReadOnly Property Right As Double
            Get
                Return Lng + WidthLng
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return WidthLng <= 0 OrElse HeightLat <= 0
            End Get
        End Property
    End Structure

    ''' <summary>Whole pixel coordinates: a control pixel, or a tile index when handed to a provider.</summary>
    Public Structure GPoint
        Friend Sub New(x As Long, y As Long)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Long
        Public ReadOnly Property Y As Long
    End Structure

    ''' <summary>A tile picture as a provider returns it: the encoded bytes (PNG, JPEG ...).</summary>
    Public MustInherit Class PureImage
        Friend ReadOnly Data As Byte()

        Friend Sub New(data As Byte())
            Me.Data = data
        End Sub
    End Class

    ''' <summary>The tile picture that GetTileImageUsingHttp downloads.</summary>
    Friend NotInheritable Class HttpTileImage
        Inherits PureImage

        Friend Sub New(data As Byte())
            MyBase.New(data)
        End Sub
    End Class

    ''' <summary>Base of the map projections; MercatorProjection is the one the providers use.</summary>
    Public MustInherit Class PureProjection
        Friend Sub New()
        End Sub
    End Class

    Public Enum AccessMode
        ''' <summary>Tiles come from the caches first, then from the provider's server.</summary>
        ServerAndCache
    End Enum

    Public Enum MouseWheelZoomType
        ''' <summary>A wheel zoom centres the map on the point under the mouse.</summary>
        MousePositionAndCenter
    End Enum

    ''' <summary>Common base of GMapRoute (open line) and GMapPolygon (closed ring).</summary>
    Public Class MapRoute
        Friend Sub New(points As IEnumerable(Of PointLatLng), name As String)
            ' The points are copied: callers clear and reuse their lists afterwards.
            If points IsNot Nothing Then Me.Points.AddRange(points)
            Me.Name = name
        End Sub

        Public Property Name As String
        Public ReadOnly Property Points As New List(Of PointLatLng)
    End Class

    ''' <summary>Tile bytes kept in memory, keyed by provider, zoom and tile; the oldest go first.</summary>
    Public Class TileMemoryCache
        Private ReadOnly _lock As New Object()
        Private ReadOnly _tiles As New Dictionary(Of String, Byte())
        Private ReadOnly _order As New Queue(Of String)
        Private _bytes As Long

        Friend Sub New()
        End Sub

        ''' <summary>Size limit in megabytes.</summary>
        Public Property Capacity As Integer = 22

        ''' <summary>Empties the cache; safe on any thread.</summary>
        Public Sub Clear()
            SyncLock _lock
                _tiles.Clear()
                _order.Clear()
                _bytes = 0
            End SyncLock
        End Sub

        Friend Function GetTile(key As String) As Byte()
            SyncLock _lock
                Dim data As Byte() = Nothing
                _tiles.TryGetValue(key, data)
                Return data
            End SyncLock
        End Function

        Friend Sub PutTile(key As String, data As Byte())
            SyncLock _lock
                If _tiles.ContainsKey(key) Then Return
                _tiles.Add(key, data)
                _order.Enqueue(key)
                _bytes += data.Length
                Do While _bytes > Capacity * 1048576L AndAlso _order.Count > 1
                    Dim oldest = _order.Dequeue()
                    _bytes -= _tiles(oldest).Length
                    _tiles.Remove(oldest)
                Loop
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' The one manager behind every map control: access mode, the two tile caches, the cache folder
    ''' and the GPX reader.
    ''' </summary>
    Public Class GMaps
        Public Shared ReadOnly Property Instance As New GMaps()

        Private _cacheLocation As String

        Private Sub New()
            Dim root = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            If String.IsNullOrEmpty(root) Then root = Path.GetTempPath()
            _cacheLocation = Path.Combine(root, "GMap.NET")
            PrimaryCache = New SQLitePureImageCache(TileFolder(_cacheLocation))
        End Sub

        ''' <summary>Stored only: ServerAndCache is the one mode the stand-in works in.</summary>
        Public Property Mode As AccessMode = AccessMode.ServerAndCache
        Public ReadOnly Property MemoryCache As New TileMemoryCache()
        ''' <summary>The tile cache on disk, in the TileDBv5 folder of the cache location.</summary>
        Public ReadOnly Property PrimaryCache As SQLitePureImageCache

        ''' <summary>The cache folder; created when read, so it always exists.</summary>
        Friend Property CacheLocation As String
            Get
                Directory.CreateDirectory(_cacheLocation)
                Return _cacheLocation
            End Get
            Set(value As String)
                _cacheLocation = value
                PrimaryCache.SetFolder(TileFolder(value))
            End Set
        End Property

        Private Shared Function TileFolder(cacheLocation As String) As String
            Return Path.Combine(cacheLocation, "TileDBv5")
        End Function

        ''' <summary>Reads GPX 1.1 text; Nothing when it is not a readable GPX document.</summary>
        Public Function DeserializeGPX(objectXml As String) As gpxType
            Return gpxType.Parse(objectXml)
        End Function

        ''' <summary>
        ''' Nothing to stop: the stand-in fetches tiles only while the map shows them and runs no
        ''' background caching job.
        ''' </summary>
        Public Sub CancelTileCaching()
        End Sub

        ''' <summary>
        ''' Compacts the tile cache file (Nothing = the primary cache). False when it could not be
        ''' done, or when another file is named: only the primary cache can be compacted.
        ''' </summary>
        Public Function OptimizeMapDb(file As String) As Boolean
            If file IsNot Nothing Then Return False
            Return PrimaryCache.Compact()
        End Function

        ''' <summary>
        ''' Adds the tiles of a cache export (a .gmdb file in the stand-in's own format, named by its
        ''' path) to the primary cache. False when the file is not such a cache.
        ''' </summary>
        Public Function ImportFromGMDB(file As String) As Boolean
            Return PrimaryCache.ImportText(System.IO.File.ReadAllText(file))
        End Function

        ''' <summary>
        ''' A tile's bytes from the memory cache, else the disk cache, else the provider; new tiles
        ''' are kept in both caches. Nothing when no source has it. Runs on the tile threads.
        ''' </summary>
        Friend Function GetTile(provider As GMapProvider, pos As GPoint, zoom As Integer) As Byte()
            Dim key = provider.Id.ToString("N") & "/" & zoom & "/" & pos.X & "/" & pos.Y
            Dim data = MemoryCache.GetTile(key)
            If data Is Nothing Then
                data = PrimaryCache.GetTile(key)
                If data Is Nothing Then
                    Dim image = provider.GetTileImage(pos, zoom)
                    If image Is Nothing OrElse image.Data Is Nothing Then Return Nothing
                    data = image.Data
                    PrimaryCache.PutTile(key, data)
                End If
                MemoryCache.PutTile(key, data)
            End If
            Return data
        End Function
    End Class

End Namespace
