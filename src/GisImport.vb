Imports GMap.NET.WindowsForms

''' <summary>
''' Record of one imported GPS or GeoJSON file. It holds the file's path and format, when it was
''' imported, whether it is hidden, an optional saved line style, and the map objects created from
''' it. The lists are created once and handed out by reference, so callers fill and empty them in
''' place.
''' </summary>
Friend NotInheritable Class GisImport

    Private _FilePath As String
    Private _Format As GisImportFormat
    Private _ImportedAt As Date
    Private _IsHidden As Boolean
    Private _HasSavedStyle As Boolean
    ''' <summary>
    ''' The three SavedStyle values carry meaning only while HasSavedStyle is True; until they are
    ''' set they stay at zero.
    ''' </summary>
    Private _SavedStyleColorArgb As Integer
    Private _SavedStyleWidth As Single
    Private _SavedStyleOpacity As Integer
    Private _Routes As New List(Of GMapRoute)
    Private _Polygons As New List(Of GMapPolygon)
    Private _Waypoints As New List(Of GMapMarker)
    Private _TrackLabels As New List(Of GMapMarker)

    ''' <summary>
    ''' ImportedAt is taken from the local clock here and has no setter, so it records when this
    ''' object was created.
    ''' </summary>
    Friend Sub New(filePath As String, format As GisImportFormat)

        MyBase.New()

        Me.FilePath = filePath
        Me.Format = format
        _ImportedAt = Date.Now

    End Sub

    Friend Property FilePath As String

        Get

            Return _FilePath

        End Get

        Set(value As String)

            _FilePath = value

        End Set

    End Property

    Friend Property Format As GisImportFormat

        Get

            Return _Format

        End Get

        Set(value As GisImportFormat)

            _Format = value

        End Set

    End Property

    Friend ReadOnly Property ImportedAt As Date

        Get

            Return _ImportedAt

        End Get

    End Property

    ''' <summary>
    ''' Shows just the file name, so C:\gps\trip.gpx shows as trip.gpx. When GetFileName yields
    ''' nothing, as for a path ending in a separator, the whole FilePath is returned instead.
    ''' </summary>
    Friend ReadOnly Property DisplayName As String

        Get

            Dim fileName As String = System.IO.Path.GetFileName(FilePath)

            If Not String.IsNullOrEmpty(fileName) Then

                Return fileName

            Else

                Return FilePath

            End If

        End Get

    End Property

    Friend Property IsHidden As Boolean

        Get

            Return _IsHidden

        End Get

        Set(value As Boolean)

            _IsHidden = value

        End Set

    End Property

    Friend Property HasSavedStyle As Boolean

        Get

            Return _HasSavedStyle

        End Get

        Set(value As Boolean)

            _HasSavedStyle = value

        End Set

    End Property

    Friend Property SavedStyleColorArgb As Integer

        Get

            Return _SavedStyleColorArgb

        End Get

        Set(value As Integer)

            _SavedStyleColorArgb = value

        End Set

    End Property

    Friend Property SavedStyleWidth As Single

        Get

            Return _SavedStyleWidth

        End Get

        Set(value As Single)

            _SavedStyleWidth = value

        End Set

    End Property

    Friend Property SavedStyleOpacity As Integer

        Get

            Return _SavedStyleOpacity

        End Get

        Set(value As Integer)

            _SavedStyleOpacity = value

        End Set

    End Property

    Friend ReadOnly Property Routes As List(Of GMapRoute)

        Get

            Return _Routes

        End Get

    End Property

    Friend ReadOnly Property Polygons As List(Of GMapPolygon)

        Get

            Return _Polygons

        End Get

    End Property

    Friend ReadOnly Property Waypoints As List(Of GMapMarker)

        Get

            Return _Waypoints

        End Get

    End Property

    ''' <summary>
    ''' Track labels are kept apart from Waypoints and are left out of ItemCount.
    ''' </summary>
    Friend ReadOnly Property TrackLabels As List(Of GMapMarker)

        Get

            Return _TrackLabels

        End Get

    End Property

    ''' <summary>
    ''' Counts routes, polygons and waypoints but not track labels. For example, 2 routes, 1 polygon
    ''' and 5 waypoints give 8, however many labels exist.
    ''' </summary>
    Friend ReadOnly Property ItemCount As Integer

        Get

            Return Routes.Count + Polygons.Count + Waypoints.Count

        End Get

    End Property

    ''' <summary>
    ''' True when the map object is one of this import's routes, polygons, waypoints or track
    ''' labels, so an export can pick this import's items out of a shared overlay.
    ''' </summary>
    Friend Function Contains(item As Object) As Boolean

        If item Is Nothing Then Return False
        Return Routes.Contains(TryCast(item, GMapRoute)) OrElse Polygons.Contains(TryCast(item, GMapPolygon)) OrElse
            Waypoints.Contains(TryCast(item, GMapMarker)) OrElse TrackLabels.Contains(TryCast(item, GMapMarker))

    End Function

End Class
