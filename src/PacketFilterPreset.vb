''' <summary>A named snapshot of packet filter settings.</summary>
Public Class PacketFilterPreset
    Public Property Name As String = ""
    ''' <summary>
    ''' Initialised so a new preset never has a Nothing Config.
    ''' </summary>
    Public Property Config As New PacketFilterConfig()
End Class
