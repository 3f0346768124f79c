Imports System.Runtime.CompilerServices
Imports GMap.NET.WindowsForms

Friend Module GMapMarkerExtensions

    ''' <summary>
    ''' True when the APRS object carries the marker's tag, which is how the object menu finds the
    ''' object behind a clicked marker (objects.Find(AddressOf marker.HasTagLike)).
    ''' </summary>
    <Extension>
    Friend Function HasTagLike(marker As GMapMarker, obj As Main.APRSObject) As Boolean
        Return obj IsNot Nothing AndAlso obj.tag IsNot Nothing AndAlso obj.tag = TryCast(marker.Tag, String)
    End Function

End Module
