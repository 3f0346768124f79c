''' <summary>
''' One station on the block list, saved as JSON by BlocklistService: an exact call sign, or with
''' IsAllSsids every SSID of a base call sign. AddedAt is the time the entry was made; LastBlockedAt
''' stays empty until the entry first catches a packet.
''' </summary>
Public NotInheritable Class BlocklistEntry
    Public Property Callsign As String = String.Empty
    Public Property IsAllSsids As Boolean
    Public Property Note As String = String.Empty
    Public Property AddedAt As Date = Date.Now
    Public Property LastBlockedAt As Date?
    Public Property HitCount As Integer

    Public Function Copy() As BlocklistEntry
        Return DirectCast(MemberwiseClone(), BlocklistEntry)
    End Function
End Class
