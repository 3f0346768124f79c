' Defines enumerations and one data structure shared across the program; only the radar mode
' enumeration sits inside the NexRad namespace, while the rest are declared outside it. Two of the
' enumerations are flag sets whose members can be combined for filtering.
Namespace NexRad
Public Enum RadarMode
    Conus
    SingleSite
    WmsConus
    WmsSingleSite
End Enum
End Namespace
Public Enum AprsMessageType
    Standard = 0
    Bulletin = 1
    NwsBulletin = 2
End Enum


''' <summary>
''' Numbering starts at 1, so an uninitialised variable of this type holds 0, which matches no named
''' member.
''' </summary>
Public Enum BeaconDestination
    Tnc1 = 1
    Tnc2 = 2
    AprsIs = 3
End Enum

''' <summary>
''' Each member is a distinct power of two, so filters combine with Or and are tested with And; None
''' (0) has no bits set.
''' </summary>
<Flags()>
Public Enum WarningTypeFilter
    None = 0
    Warnings = 1
    Watches = 2
    Advisories = 4
    Other = 8
    FireWeather = 16
    All = Warnings Or Watches Or Advisories Or Other Or FireWeather  ' 31
End Enum

Public Enum EventSeverity
    Info
    Warning
    [Error]
End Enum

Friend Enum TncState
    Off
    Connecting
    [On]
    Reconnecting
End Enum

Public Structure SatInfo
    Public PrnId As Integer
    Public Elevation As Integer
    Public Azimuth As Integer
    Public Snr As Integer
End Structure

Public Enum TooltipStyle
    Rounded
    Square
    Badge
End Enum

Friend Enum BeaconPositionFormat
    Uncompressed
    CompressedBase91
    MicE
End Enum

''' <summary>
''' The values are explicit, so casting an integer in the range 0 through 14 to this type gives the
''' member of the same number.
''' </summary>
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

Public Enum MessageVia
    RF
    AprsIs
End Enum

Public Enum MessageFolder
    Inbox
    Sent
    Drafts
    Deleted
    Bulletins
End Enum

''' <summary>
''' Same bit layout as the warning filter; All here is 1+2+4+8 = 15.
''' </summary>
<Flags()>
Public Enum FireCategoryFilter
    None = 0
    Wildfires = 1
    Prescribed = 2
    Complexes = 4
    Other = 8
    All = Wildfires Or Prescribed Or Complexes Or Other
End Enum

Friend Enum TncPacketKind
    Beacon
    Message
    Ack
End Enum
