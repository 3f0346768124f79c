Namespace NexRad

''' <summary>
''' Selects among four radar display modes, two of them WMS-based.
''' </summary>
Public Enum RadarMode
    Conus = 0
    SingleSite = 1
    WmsConus = 2
    WmsSingleSite = 3
End Enum

End Namespace
