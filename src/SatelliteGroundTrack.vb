Imports GMap.NET

''' <summary>
''' A satellite's path over the earth, held as runs of map points before and
''' after a given moment. A new run starts where the track is broken, so that
''' no line is drawn across the gap.
''' </summary>
Public NotInheritable Class SatelliteGroundTrack

    ''' <summary>Constructor.</summary>
    Public Sub New()
    End Sub

    ''' <summary>The runs of points before the moment.</summary>
    Private _Behind As New List(Of List(Of PointLatLng))

    ''' <summary>The runs of points after the moment.</summary>
    Private _Ahead As New List(Of List(Of PointLatLng))

    ''' <summary>The runs of points before the moment.</summary>
    Public ReadOnly Property Behind() As List(Of List(Of PointLatLng))
        Get
            ' Holds a drawn path split in two: Behind and Ahead each hold runs of map points, and
            ' a caller starts a new inner list wherever the line must not be joined. The getters
            ' hand out the live lists themselves, so callers fill and clear them in place.
            Return _Behind
        End Get
    End Property

    ''' <summary>The runs of points after the moment.</summary>
    Public ReadOnly Property Ahead() As List(Of List(Of PointLatLng))
        Get
            ' Nothing here replaces either outer list, so each property returns the same list
            ' object for the life of the track.
            Return _Ahead
        End Get
    End Property

End Class
