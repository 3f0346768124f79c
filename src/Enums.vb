''' <summary>
''' Enums and small value structures shared across the program. They cover group-messaging replies,
''' message types, folders and routes, beacon destinations and position formats, event severity,
''' import formats, local-weather and modem states, tooltip styles, and satellite and chart data
''' points. Two of the enums are bit flags used to filter fires and weather warnings.
''' </summary>
Friend Enum AnsrvrMessageKind
    Unrecognised = 0
    GroupChat = 1
    Joined = 2
    Left = 3
    DeliveryReceipt = 4
    GroupCreated = 5
    NoSuchGroup = 6
    GroupDoesNotExist = 7
    GroupDescription = 8
    MyGroupsList = 9
    GroupOwner = 10
    GroupMemberCount = 11
    GroupNotice = 12
    DuplicateSuppressed = 13
End Enum

Public Enum AprsMessageType
    Standard = 0
    Bulletin = 1
    NwsBulletin = 2
End Enum

Public Enum BeaconDestination
    ''' <summary>
    ''' Numbering starts at 1, so an uninitialised value of 0 matches none of the named
    ''' destinations.
    ''' </summary>
    Tnc1 = 1
    Tnc2 = 2
    AprsIs = 3
End Enum

Friend Enum BeaconPositionFormat
    Uncompressed = 0
    CompressedBase91 = 1
    MicE = 2
End Enum

Public Enum EventSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum

''' <summary>
''' All equals 1 + 2 + 4 + 8, which is every category bit. Adding a category means raising All as
''' well, or the new bit is left out of the full filter.
''' </summary>
<Flags>
Public Enum FireCategoryFilter
    None = 0
    Wildfires = 1
    Prescribed = 2
    Complexes = 4
    Other = 8
    All = 15
End Enum

''' <summary>
''' How the packet filter treats the stations its criteria match: Include shows only those, Exclude
''' hides them and shows the rest.
''' </summary>
Public Enum FilterMode
    Include = 0
    Exclude = 1
End Enum

Friend Enum GisImportFormat
    Gpx = 0
    Kml = 1
    GeoJson = 2
End Enum

Friend Enum LocalWeatherState
    Off = 0
    Waiting = 1
    Current = 2
    Stale = 3
    NoFile = 4
    BadData = 5
End Enum

Public Enum MessageFolder
    Inbox = 0
    Sent = 1
    Drafts = 2
    Deleted = 3
    Bulletins = 4
    Ansrvr = 5
End Enum

Public Enum MessageVia
    RF = 0
    AprsIs = 1
End Enum

Friend Enum MicEStatus
    OffDuty = 0
    EnRoute = 1
    InService = 2
    Returning = 3
    Committed = 4
    Special = 5
    Priority = 6
    Emergency = 7
    Custom0 = 8
    Custom1 = 9
    Custom2 = 10
    Custom3 = 11
    Custom4 = 12
    Custom5 = 13
    Custom6 = 14
End Enum

Friend Enum SafeFileLoadStatus
    NotFound = 0
    Loaded = 1
    RecoveredFromBackup = 2
    Failed = 3
End Enum

Public Structure SatInfo
    Public PrnId As Integer
    Public Elevation As Integer
    Public Azimuth As Integer
    Public Snr As Integer
End Structure

Public Structure SatellitePoint
    Public Latitude As Double
    Public Longitude As Double
    Public AltitudeKm As Double
    Public SpeedKmh As Double
End Structure

Friend Enum TncPacketKind
    Beacon = 0
    Message = 1
    Ack = 2
End Enum

Friend Enum TncState
    Off = 0
    Connecting = 1
    [On] = 2
    Reconnecting = 3
End Enum

Public Enum TooltipStyle
    Rounded = 0
    Square = 1
    Badge = 2
End Enum

''' <summary>
''' All equals 1 + 2 + 4 + 8 + 16, which is the five filter bits. A new warning type needs All
''' raised to include its bit.
''' </summary>
<Flags>
Public Enum WarningTypeFilter
    None = 0
    Warnings = 1
    Watches = 2
    Advisories = 4
    Other = 8
    FireWeather = 16
    All = 31
End Enum

Friend Enum WeatherDashboardRange
    Day = 0
    Week = 1
    Month = 2
    All = 3
End Enum

Friend Structure WeatherPoint
    Public X As Double
    Public Value As Double
    Public IsAfterGap As Boolean
End Structure
