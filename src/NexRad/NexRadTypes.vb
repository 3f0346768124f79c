' Defines the data types that a NEXRAD radar component hands to its listeners: a scan-rate summary
' for the current site, a radar site description, and one EventArgs class for each notification
' (scan rate found, site selected, tiles refreshed, error, data expired, site offline, status
' message). Each type takes its values through its constructor and exposes them only as read-only
' properties, so handlers get a snapshot that the shown code never changes afterwards.
' NexRadScanInfo comes from FromIntervalSeconds, which labels a measured interval with a scan
' mode, or from Unknown. Its derived properties turn that interval into a refresh period and a
' display line.
Namespace NexRad

    ''' <summary>Detailed scan rate information for the current site.</summary>
    Public Class NexRadScanInfo
        Private ReadOnly _latestScanUtc As DateTime
        Private ReadOnly _isAdaptive As Boolean
        ''' <summary>
        ''' Any value at or below zero means no measured rate to AdaptedIntervalMinutes and
        ''' DisplayText, and Unknown uses -1 for this.
        ''' </summary>
        Private _ScanIntervalSeconds As Double
        ''' <summary>Estimated average interval between scans in seconds.</summary>
        Public ReadOnly Property ScanIntervalSeconds As Double
            Get
                Return _ScanIntervalSeconds
            End Get
        End Property
        Private _ScanMode As String
        ''' <summary>Inferred scan mode label.</summary>
        Public ReadOnly Property ScanMode As String
            Get
                Return _ScanMode
            End Get
        End Property
        ''' <summary>UTC timestamp of the most recent scan.</summary>
        Public ReadOnly Property LatestScanUtc As DateTime
            Get
                Return _latestScanUtc
            End Get
        End Property
        Private _Site As String
        ''' <summary>Radar site ICAO.</summary>
        Public ReadOnly Property Site As String
            Get
                Return _Site
            End Get
        End Property
        ''' <summary>
        ''' True for instances built by FromIntervalSeconds and False for Unknown; direct
        ''' constructor callers may pass either.
        ''' </summary>
        Public ReadOnly Property IsAdaptive As Boolean
            Get
                Return _isAdaptive
            End Get
        End Property
        ''' <summary>Recommended auto-refresh interval in minutes (scan rate + 15 s).</summary>
        Public ReadOnly Property AdaptedIntervalMinutes As Double
            Get
                ' An unknown or non-positive rate falls back to a fixed five-minute refresh.
                If ScanIntervalSeconds <= 0 Then Return 5.0
                ' Adds a 15 s margin, converts to minutes and clamps to at least one minute; 285 s
                ' gives (285+15)/60 = 5.0 min, while 30 s gives 0.75, which is raised to 1.0.
                Return Math.Max(1.0, (ScanIntervalSeconds + 15.0) / 60.0)
            End Get
        End Property
        ''' <summary>Display string.</summary>
        Public ReadOnly Property DisplayText As String
            Get
                ' Checked before formatting, so Unknown never shows its -1 interval or its
                ' "Unknown" mode label.
                If ScanIntervalSeconds <= 0 Then Return "Scan rate: unknown"
                ' A non-empty site is followed by two spaces, then the mode label and the refresh
                ' minutes to one decimal; site "KTLX", mode "Normal" and 285 s give "KTLX  Normal
                ' 5.0 min. Refresh", with the decimal separator taken from the current culture.
                Return String.Format("{0}{1} {3:N1} min. Refresh", _
                                     If(String.IsNullOrEmpty(Site), "", Site & "  "), _
                                     ScanMode, ScanIntervalSeconds, AdaptedIntervalMinutes)
            End Get
        End Property
        Public Sub New(intervalSec As Double, mode As String, latestScanUtc As DateTime, site As String, isAdaptive As Boolean)
            _ScanIntervalSeconds = intervalSec
            _ScanMode = mode
            _latestScanUtc = latestScanUtc
            _Site = site
            _isAdaptive = isAdaptive
        End Sub
        ''' <summary>
        ''' Builds a new instance on every read; the -1 interval makes AdaptedIntervalMinutes return
        ''' 5.0 and DisplayText report an unknown rate.
        ''' </summary>
        Public Shared ReadOnly Property Unknown As NexRadScanInfo
            Get
                Return New NexRadScanInfo(-1.0, "Unknown", DateTime.MinValue, "", False)
            End Get
        End Property
        ''' <summary>
        ''' Picks a label by upper bounds checked in ascending order, so the first bound that fits
        ''' wins: 120 s gives "MESO-SAILS x2", 200 s "Normal" and 300 s "Clear Air". Zero or
        ''' negative intervals fall into the first branch and are labelled "MESO-SAILS x3".
        ''' </summary>
        Public Shared Function FromIntervalSeconds(intervalSec As Double, latestScanUtc As DateTime, site As String) As NexRadScanInfo
            Dim mode As String
            If intervalSec <= 100 Then
                mode = "MESO-SAILS x3"
            ElseIf intervalSec <= 130 Then
                mode = "MESO-SAILS x2"
            ElseIf intervalSec <= 165 Then
                mode = "SAILS x1"
            ElseIf intervalSec <= 270 Then
                mode = "Normal"
            Else
                mode = "Clear Air"
            End If
            ' Instances from this factory are always marked adaptive, unlike Unknown.
            Return New NexRadScanInfo(intervalSec, mode, latestScanUtc, site, True)
        End Function
    End Class

    ''' <summary>Raised when scan rate / mode for the current site has been determined.</summary>
    Public Class NexRadScanRateEventArgs
        Inherits EventArgs
        Private _ScanInfo As NexRadScanInfo
        Public ReadOnly Property ScanInfo As NexRadScanInfo
            Get
                Return _ScanInfo
            End Get
        End Property
        ''' <summary>
        ''' Stores the info unchanged; handlers read the same object through ScanInfo.
        ''' </summary>
        Public Sub New(info As NexRadScanInfo)
            _ScanInfo = info
        End Sub
    End Class

    ''' <summary>Raised when the user selects a new radar site.</summary>
    Public Class NexRadSiteSelectedEventArgs
        Inherits EventArgs
        Private _Site As RadarSiteInfo
        Public ReadOnly Property Site As RadarSiteInfo
            Get
                Return _Site
            End Get
        End Property
        Public Sub New(site As RadarSiteInfo)
            ' The selected site is stored as passed, with its distance as computed by whoever
            ' built it.
            _Site = site
        End Sub
    End Class

    ''' <summary>Raised when new radar tiles have been loaded and the radar should update its display time.</summary>
    Public Class NexRadRefreshEventArgs
        Inherits EventArgs
        Private _RefreshTimeUtc As DateTime
        Public ReadOnly Property RefreshTimeUtc As DateTime
            Get
                Return _RefreshTimeUtc
            End Get
        End Property
        ''' <summary>
        ''' The time is stored as given; nothing here converts it to UTC, so the caller must pass a
        ''' UTC value to match the property name.
        ''' </summary>
        Public Sub New(refreshTime As DateTime)
            _RefreshTimeUtc = refreshTime
        End Sub
    End Class

    ''' <summary>Raised when an error occurs.</summary>
    Public Class NexRadErrorEventArgs
        Inherits EventArgs
        Private _SourceException As Exception
        Public ReadOnly Property SourceException As Exception
            Get
                Return _SourceException
            End Get
        End Property
        ''' <summary>
        ''' The exception is only stored, not rethrown; handlers read it from SourceException.
        ''' </summary>
        Public Sub New(ex As Exception)
            _SourceException = ex
        End Sub
    End Class

    ''' <summary>Raised when the currently displayed radar data has expired.</summary>
    Public Class NexRadDataUnavailableEventArgs
        Inherits EventArgs
        Private _LastDataUtc As DateTime
        Public ReadOnly Property LastDataUtc As DateTime
            Get
                Return _LastDataUtc
            End Get
        End Property
        Private _Reason As String
        Public ReadOnly Property Reason As String
            Get
                Return _Reason
            End Get
        End Property
        ''' <summary>
        ''' Reason is free text set by the raiser, and both values are kept unchanged for handlers.
        ''' </summary>
        Public Sub New(lastDataUtc As DateTime, reason As String)
            _LastDataUtc = lastDataUtc
            _Reason = reason
        End Sub
    End Class

    ''' <summary>Raised when the current radar site has not sent new data.</summary>
    Public Class NexRadOfflineEventArgs
        Inherits EventArgs
        Private _SiteIcao As String
        Public ReadOnly Property SiteIcao As String
            Get
                Return _SiteIcao
            End Get
        End Property
        Private _LastScanUtc As DateTime
        Public ReadOnly Property LastScanUtc As DateTime
            Get
                Return _LastScanUtc
            End Get
        End Property
        Private _Reason As String
        Public ReadOnly Property Reason As String
            Get
                Return _Reason
            End Get
        End Property
        ''' <summary>
        ''' Stores the site identifier, the time of its last scan and a free-text reason, all
        ''' unchanged.
        ''' </summary>
        Public Sub New(icao As String, lastScan As DateTime, reason As String)
            _SiteIcao = icao
            _LastScanUtc = lastScan
            _Reason = reason
        End Sub
    End Class

    ''' <summary>Raised when engine issues a status message.</summary>
    Public Class NexRadStatusEventArgs
        Inherits EventArgs
        Private _StatusMessage As String
        Public ReadOnly Property StatusMessage As String
            Get
                Return _StatusMessage
            End Get
        End Property
        ''' <summary>
        ''' The message is passed through as is for display or logging by handlers.
        ''' </summary>
        Public Sub New(message As String)
            _StatusMessage = message
        End Sub
    End Class

    ''' <summary>Describes a NEXRAD WSR-88D ground radar site.</summary>
    Public Class RadarSiteInfo
        Private _Icao As String
        ''' <summary>4-character ICAO identifier. e.g. "KTLX"</summary>
        Public ReadOnly Property Icao As String
            Get
                Return _Icao
            End Get
        End Property
        Private _Name As String
        ''' <summary>Human-readable location name.</summary>
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property
        Private _Latitude As Double
        ''' <summary>Latitude in decimal degrees.</summary>
        Public ReadOnly Property Latitude As Double
            Get
                Return _Latitude
            End Get
        End Property
        Private _Longitude As Double
        ''' <summary>Longitude in decimal degrees.</summary>
        Public ReadOnly Property Longitude As Double
            Get
                Return _Longitude
            End Get
        End Property
        Private _DistanceKm As Double
        ''' <summary>Approximate distance from current location in km.</summary>
        Public ReadOnly Property DistanceKm As Double
            Get
                Return _DistanceKm
            End Get
        End Property
        ''' <summary>
        ''' Distance defaults to 0 when the caller computes none, so a zero distance alone does not
        ''' show that the site is nearby.
        ''' </summary>
        Public Sub New(icao As String, name As String, latitude As Double, longitude As Double, Optional distanceKm As Double = 0)
            _Icao = icao
            _Name = name
            _Latitude = latitude
            _Longitude = longitude
            _DistanceKm = distanceKm
        End Sub
        Public Overrides Function ToString() As String
            ' Joins the identifier and name with two spaces, e.g. "KTLX" and a name give "KTLX  "
            ' followed by that name.
            Return String.Format("{0}  {1}", Icao, Name)
        End Function
    End Class

End Namespace
