''' <summary>
''' Contract and enums for aircraft tracking. Each source reports a display name, whether it is
''' local, its largest query radius and its minimum polling interval, and answers a circular-area
''' query with a fetch result. The status enum gives why aircraft may be absent. The action, flag
''' and icon enums cover per-aircraft commands, markings and symbol classes.
''' </summary>
Public Interface IAdsbSource
    ''' <summary>
    ''' For pop-up messages and in the GUI to identify the source e.g. "adsb.fi", "airplanes.live"
    ''' </summary>
    ReadOnly Property Name As String
    ''' <summary>
    ''' True for a local receiver, false for the internet APIs.
    ''' </summary>
    ReadOnly Property IsLocal As Boolean
    ''' <summary>
    ''' The largest radius the source accepts in one query
    ''' </summary>
    ReadOnly Property MaxRadiusNauticalMiles As Double
    ''' <summary>
    ''' How frequently the source can be polled
    ''' </summary>
    ReadOnly Property MinimumIntervalSeconds As Integer
    ''' <summary>
    ''' Fetches the aircraft inside the circular area of the query.
    ''' </summary>
    Function GetAircraft(ByVal query As AdsbQuery) As AdsbFetchResult
End Interface


Public Enum AdsbStatusKind
    ''' <summary>
    ''' Everything's fine. We got aircraft or not. This is the default.
    ''' </summary>
    Normal
    ''' <summary>
    ''' We can't get aircraft from any source.
    ''' </summary>
    NoSource
    ''' <summary>
    ''' The timed poll hasn't fired yet
    ''' </summary>
    Waiting
    ''' <summary>
    ''' The radius is beyond what the sources can cover.
    ''' </summary>
    ViewTooWide
    ''' <summary>
    ''' Exceeded a hard limit.
    ''' </summary>
    OverLimit
    ''' <summary>
    ''' The sources tried are currently failing.
    ''' </summary>
    SourcesFailing
End Enum

''' <summary>
''' Each action toggles one state, but the numbers differ from the matching flag bits: ToggleMute is
''' 3 while Muted is 4, so the two enums cannot be cast into each other.
''' </summary>
Public Enum AdsbAircraftAction
    None = 0
    ToggleTrack = 1
    TogglePin = 2
    ToggleMute = 3
    ToggleSendToAprs = 4
End Enum

''' <summary>
''' Each value is its own bit, so markings combine; for example, Tracked Or Muted is 5 and Pinned Or
''' SendingToAprs is 10.
''' </summary>
<Flags>
Public Enum AdsbAircraftFlags
    None = 0
    Tracked = 1
    Pinned = 2
    Muted = 4
    SendingToAprs = 8
End Enum

Public Enum AdsbIconClass
    Unknown = 0
    Airliner = 1
    Heavy = 2
    BusinessJet = 3
    SingleProp = 4
    TwinProp = 5
    HighPerformance = 6
    Glider = 7
    Helicopter = 8
    Balloon = 9
    GroundVehicle = 10
End Enum
