Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Math
Imports System.Management
Imports System.Threading
Imports System.Net.Sockets
Imports System.Web
Imports System.Net.Mail
Imports Microsoft.Win32
Imports System.Net.Http
Imports System.Net.WebSockets

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' Display name, kept as a compile-time constant so it can be used anywhere a constant
    ''' expression is needed, including in other constants and attribute arguments.
    ''' </summary>
    Public Const applicationName As String = "PinPoint APRS"
    ''' <summary>
    ''' Build identifier held as a String, not a number, so leading zeros and exact digits are kept
    ''' as written when it is shown or compared as text.
    ''' </summary>
    Public Const BUILD As String = "261206"
    ''' <summary>
    ''' A ceiling of 1000 polygons for station tracking, kept as a single named value so the limit
    ''' can be changed in one place.
    ''' </summary>
    Const MAXTRACKINGPOLYGONS As Integer = 1000

    ''' <summary>
    ''' A ceiling for message numbers; 50000 has five decimal digits, so any number up to this value
    ''' prints as at most five characters.
    ''' </summary>
    Private Const MaxMessageNumber As Integer = 50000
    ' Each locally-originated message is sent this number of times, waiting for an acknowledgment after each attempt.
    Private Const MaxRetries As Integer = 5

    ''' <summary>
    ''' Shared fields have one copy for the whole process, no matter how many Main instances exist,
    ''' and can be read through the class name without holding a form reference.
    ''' </summary>
    Public Shared _NoSSIDcallsign As String
    ''' <summary>
    ''' Three Integer counters declared on one line; each starts at zero, and being Shared they keep
    ''' counting across every Main instance.
    ''' </summary>
    Public Shared _inMessages, _sntMessages, _objReports As Integer

    ''' <summary>
    ''' Auto marshals the sound name as Unicode on current Windows; the result is nonzero when winmm
    ''' reports success.
    ''' </summary>
    Private Declare Auto Function PlaySound Lib "winmm.dll" Alias "PlaySound" (ByVal lpszSoundName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' With SND_ASYNC, PlaySound returns right away and the sound plays in the background, so the
    ''' calling thread is not held up.
    ''' </summary>
    Const SND_ASYNC As Integer = &H1
    ''' <summary>
    ''' SND_SYNC is zero, so it adds no bits when combined with Or; it simply means "not async", and
    ''' PlaySound then returns only after the sound ends.
    ''' </summary>
    Const SND_SYNC As Integer = &H0

    ''' <summary>
    ''' GetGuiResources reports how many GDI objects (uiFlags 0) or USER objects (uiFlags 1) a
    ''' process currently holds. Windows caps each kind per process, so the count is a way to watch
    ''' handle use while markers and fonts are created.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetGuiResources")>
    Private Shared Function GetGuiResources(ByVal hProcess As IntPtr, ByVal uiFlags As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' Selector values that tell a shared routine which coordinate it is handling, so one method
    ''' can format or parse both latitude (0) and longitude (1).
    ''' </summary>
    Public Const ISLATITUDE As Integer = 0
    Public Const ISLONGITUDE As Integer = 1
    ''' <summary>
    ''' NMEA 0183 sentences from a GPS receiver begin with "$", so this prefix separates GPS
    ''' sentences from other serial text.
    ''' </summary>
    Private Const GPS_SENTENCE As String = "$"
    ''' <summary>
    ''' Control characters built from their code points: ChrW(3) is Ctrl-C and ChrW(27) is Escape.
    ''' Neither can appear in the source as a literal.
    ''' </summary>
    Public Const CTRL_C As String = ChrW(3)
    Public Const CR As String = vbCr
    Public Const ESC As String = ChrW(27)

    ''' <summary>
    ''' ImageList that holds the station symbol images; a symbol is looked up by its index or key in
    ''' this list.
    ''' </summary>
    Public symbolList As New ImageList
    ''' <summary>
    ''' The client and its stream are Shared, so the program has one connection to the internet
    ''' reporting network, used by every code path that reads or writes it.
    ''' </summary>
    Public Shared APRSISclient As TcpClient
    Public Shared APRSISstream As NetworkStream
    ''' <summary>
    ''' Three map layers declared on one line. Each GMapOverlay must be added to the map control's
    ''' Overlays collection before its markers, routes or polygons are drawn.
    ''' </summary>
    Public Shared iconOverlay, objectOverlay, routesOverlay As GMapOverlay
    Public Shared _GPXwaypointCounter As Integer
    ''' <summary>
    ''' The map coordinates and grid text under the mouse pointer, stored as Shared so that other
    ''' classes can read them through the class name.
    ''' </summary>
    Public Shared _mouseLatitude, _mouseLongitude As Double
    Public Shared _mouseGrid As String
    ''' <summary>
    ''' Freehand track drawing state: the flag marks an active session, the list gathers the clicked
    ''' points in order, and a temporary route and dot layer show progress until the track is
    ''' finished.
    ''' </summary>
    Private _isDrawingTrack As Boolean
    Private _trackPoints As List(Of PointLatLng)
    Private _trackLiveRoute As GMapRoute
    Private _trackDotsOverlay As GMapOverlay
    Private _drawnTrackCounter As Integer
    Private _drawingPalette As TrackDrawingPalette
    ''' <summary>
    ''' The route or polygon that was under the cursor when a context menu opened, stored so the
    ''' menu's item handlers know which one to act on after the click.
    ''' </summary>
    Private _rightClickedRoute As GMapRoute
    Private _rightClickedPolygon As GMapPolygon
    Private _isMovingMarker As Boolean
    Private _movingMarker As GMapMarker
    ''' <summary>
    ''' PointLatLng is a structure, so this field holds its own copy of the coordinates; moving the
    ''' marker afterwards does not change it, and it can be used to put the marker back.
    ''' </summary>
    Private _movingMarkerOriginalPosition As PointLatLng
    Private _suppressNextMarkerClick As Boolean
    Private _suppressNextPolygonClick As Boolean
    Public Shared contextMenuMarker As GMapMarker

    ' State for the measure-distance click tool.
    Private _isMeasuringDistance As Boolean
    ''' <summary>
    ''' Together with the flag above, these fields hold the measuring tool's start point, the
    ''' temporary line to the pointer and the text that reports the distance.
    ''' </summary>
    Private _measureStartPoint As PointLatLng
    Private _measureLiveRoute As GMapRoute
    Private _measureDistanceText As String

    ' State for the draw-aircraft-area circle tool.
    Private _isDrawingAdsbArea As Boolean
    ''' <summary>
    ''' The circle tool's centre, radius, own overlay, polygon and label, held while the user drags
    ''' out an area on the map.
    ''' </summary>
    Private _adsbDrawCenter As PointLatLng
    Private _adsbDrawRadiusNm As Double
    Private _adsbDrawOverlay As GMapOverlay
    Private _adsbDrawCircle As GMapPolygon
    Private _adsbDrawLabelText As String

    ''' <summary>
    ''' Shared counter with one value for the whole process; it starts at zero.
    ''' </summary>
    Public Shared _colorCounter As Integer
    Public Shared myMarker As MapIcon
    ''' <summary>
    ''' A Font holds an unmanaged GDI handle, so one instance stored here can be reused instead of
    ''' creating a new font for each tooltip.
    ''' </summary>
    Private _tooltipFont As Font

    ''' <summary>
    ''' Messages waiting for acknowledgment, keyed by a String. A Windows Forms Timer raises Tick on
    ''' the UI thread, so its handler can change this dictionary and the controls without
    ''' marshaling.
    ''' </summary>
    Private _pendingRetries As New Dictionary(Of String, PendingRetry)
    Private _retryTimer As System.Windows.Forms.Timer

    ' Auto Answer Service
    Private Const AutoAnswerCooldownMinutes As Integer = 15
    ''' <summary>
    ''' Time of the last auto-answer for each String key. With a 15-minute cooldown, a reply sent at
    ''' 10:00 means another from the same key is held back until 10:15.
    ''' </summary>
    Private _lastAutoAnswerSent As New Dictionary(Of String, DateTime)

    ' Automatic-acknowledgment duplicate suppression
    Private Const AckSuppressionWindowSeconds As Integer = 30
    ''' <summary>
    ''' Time of the last acknowledgment for each key. Within the 30-second window a repeat is
    ''' suppressed, so a message copy heard again 20 seconds later gets no second acknowledgment.
    ''' </summary>
    Private _lastAckSent As New Dictionary(Of String, DateTime)

    ' APRS-IS in-message deduplication (IGate duplicate suppression)
    Private Const UnnumberedMessageDedupeWindowSeconds As Integer = 30
    ''' <summary>
    ''' The numbered window is 30 minutes, which is 1800 seconds, 60 times the 30-second window for
    ''' unnumbered messages.
    ''' </summary>
    Private Const NumberedMessageDedupeWindowMinutes As Integer = 30
    ''' <summary>
    ''' ReadOnly means only a constructor can assign this reference; the service's own state can
    ''' still change.
    ''' </summary>
    Private ReadOnly _telemetryService As New TelemetryService

    ''' <summary>
    ''' Connection state for the internet link: the time of the last received data, a flag for a
    ''' connect in progress, and a flag so that a connect error is reported once rather than on
    ''' every retry.
    ''' </summary>
    Private _APRSISintentConnected As Boolean
    Private _aprsisLastReceived As DateTime
    Private _isAPRSISConnecting As Boolean
    Private _isAPRSISConnectErrorReported As Boolean
    Private _watchdogTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' One "already reported" flag for each overlay feed, so a failing feed puts one entry in the
    ''' log instead of one on every refresh.
    ''' </summary>
    Private _isNexRadRefreshFailureReported As Boolean
    Private _isNexRadDataOutageReported As Boolean
    Private _isWarningsRefreshFailureReported As Boolean
    Private _isWildfireRefreshFailureReported As Boolean

    Private _localWeather As LocalWeatherService
    Private _localWeatherOverlay As GMapOverlay
    Private _localWeatherMarker As LocalWeatherMarker
    ''' <summary>
    ''' 30000 ms is 30 seconds, so ten checks fit in each five-minute minimum interval between
    ''' sends. A send can therefore happen up to 30 seconds after that minimum has passed.
    ''' </summary>
    Private Const WeatherSendCheckMilliseconds As Integer = 30000
    Private Const MinimumWeatherSendMinutes As Integer = 5
    ''' <summary>
    ''' With a threshold of 10 and a 30-second check, failures would need to continue for about five
    ''' minutes before they cross the threshold.
    ''' </summary>
    Private Const WeatherSendFailuresBeforeReporting As Integer = 10
    Private _weatherSendTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Two UTC times that answer different questions: which weather reading was last sent, and when
    ''' it was sent. Storing both in UTC keeps comparisons correct across daylight-saving changes.
    ''' </summary>
    Private _weatherSentReadingUtc As DateTime
    Private _weatherSentAtUtc As DateTime
    Private _weatherSendFailureCount As Integer
    Private _isWeatherSendProblemReported As Boolean
    Private _weatherDashboard As WeatherDashboardForm
    Private _weatherDashboardMenuItem As ToolStripMenuItem

    ''' <summary>
    ''' ThreadStatic gives each thread its own copy of this flag, starting False, so work on one
    ''' thread never sees another thread's value. A field marked this way must not be given an
    ''' initializer, because the initializer would run on only one thread.
    ''' </summary>
    <ThreadStatic>
    Private Shared _isProcessingThirdPartyInner As Boolean
    ''' <summary>
    ''' A dedicated lock object for the IGate transmit tables below. Dictionary(Of TKey, TValue) is
    ''' not safe when several threads write to it at once.
    ''' </summary>
    Private ReadOnly _txIGateLock As New Object
    ''' <summary>
    ''' ReadOnly collections: the references are fixed once the constructor runs, while their
    ''' entries are still added and removed.
    ''' </summary>
    Private ReadOnly _rfDirectHeard As New Dictionary(Of String, DateTime)
    Private ReadOnly _rfAnyHeard As New Dictionary(Of String, DateTime)
    Private ReadOnly _txIGateCourtesyRemaining As New Dictionary(Of String, CourtesyCredit)
    ''' <summary>
    ''' Send timestamps grouped under an Integer key, one list of DateTime values per key, from
    ''' which the sends inside a time window can be counted.
    ''' </summary>
    Private ReadOnly _txIGateSendTimestamps As New Dictionary(Of Integer, List(Of DateTime))

    ''' <summary>
    ''' Overlay managers for radar, warnings, wildfires, aircraft, the space station and satellites,
    ''' each a separate object the form holds and switches on or off.
    ''' </summary>
    Private _nexrad As PinPoint.NexRad.NexRadOverlayManager
    Private _warnings As PinPoint.WeatherWarnings.WeatherWarningOverlayManager
    Private _warningListForm As WeatherWarningsListForm
    Private _wildfire As PinPoint.WildfireOverlay.WildfireOverlayManager
    Private _adsb As AdsbOverlayManager
    Private _iss As IssOverlayManager
    Private _satElements As SatelliteElementService
    Private _satellites As SatelliteOverlayManager
    ''' <summary>
    ''' Aircraft list and area stores are ReadOnly, so one instance of each lasts for the life of
    ''' the form.
    ''' </summary>
    Private ReadOnly _adsbLists As New AdsbAircraftLists
    Private ReadOnly _adsbAreas As New AdsbAreaStore
    Private _adsbList As AdsbListForm
    Private _lastAdsbSnapshot As AdsbSnapshot
    Private _adsbAprs As AdsbAprsRelayService
    Private _eventsStatusSeparator As ToolStripStatusLabel
    Private _eventsStatusLabel As ToolStripStatusLabel
    ''' <summary>
    ''' Tree nodes indexed by String, so a station's node can be found with a lookup rather than by
    ''' walking the tree. Friend lets other types in the same assembly reach it.
    ''' </summary>
    Private _treeParents As New Dictionary(Of String, TreeNode)
    Friend _treeNodeCache As New Dictionary(Of String, TreeNode)
    Friend _lastHeardFilter As LastHeardFilterController
    ''' <summary>
    ''' Remembers whether an alert was already raised for being inside a warning area, so the same
    ''' state does not raise it again.
    ''' </summary>
    Private _alertedInsideWarningArea As Boolean

    ''' <summary>
    ''' Declared as Double, so it can be compared with TimeSpan.TotalHours without a conversion; a
    ''' 25-hour-old reading exceeds the 24-hour limit.
    ''' </summary>
    Private Const WeatherMenuMaximumAgeHours As Double = 24
    Private ReadOnly _latestWeather As New Dictionary(Of String, StationWeather)
    Private ReadOnly _stationMenuExtraItems As New List(Of ToolStripMenuItem)
    ''' <summary>
    ''' At most 3 links are taken from a comment, and a displayed link is capped at 48 characters.
    ''' </summary>
    Private Const MaximumCommentLinks As Integer = 3
    Private Const MaximumLinkDisplayLength As Integer = 48
    Private Shared counter As Integer

    ''' <summary>
    ''' Two TNC connections, each with its own menu item and status label. _currentRxTncNumber is an
    ''' Integer and starts at 0 until code sets it.
    ''' </summary>
    Private _tnc1 As TncConnection
    Private _tnc2 As TncConnection
    Private _tnc1MenuItem As ToolStripMenuItem
    Private _tnc2MenuItem As ToolStripMenuItem
    Private _tncMenuSeparator As ToolStripSeparator
    Private _connectAllTncsMenuItem As ToolStripMenuItem
    Private _disconnectAllTncsMenuItem As ToolStripMenuItem
    Private _tnc2StatusSeparatorLabel As ToolStripStatusLabel
    Private _tnc2StatusLabel As ToolStripStatusLabel
    Private _currentRxTncNumber As Integer
    ''' <summary>
    ''' ReadOnly duplicate-position filter; one instance lasts for the life of the form.
    ''' </summary>
    Private ReadOnly _positionDuplicateFilter As New PositionDuplicateFilter
    Private _aprsDeviceIdentifier As New AprsDeviceIdentifier(Path.Combine(_applicationPath, DeviceDatabaseFolder, DeviceDatabaseFileName))
    ''' <summary>
    ''' Relative folder and file name of the device-identification JSON database. UnknownDeviceText
    ''' is the text shown when no device is matched.
    ''' </summary>
    Private Const DeviceDatabaseFolder As String = "DeviceId"
    Private Const DeviceDatabaseFileName As String = "tocalls.pretty.json"
    Private Const UnknownDeviceText As String = "Unknown"
    Private _currentAprsIsRawLine As String
    ''' <summary>
    ''' A reassembler of the nested type TncConnection.YaesuPacketReassembler, held here for
    ''' simulation input.
    ''' </summary>
    Private ReadOnly _simulationYaesuReassembler As New TncConnection.YaesuPacketReassembler
    Private serialPorts As String()
    ''' <summary>
    ''' Background threads for GPS and internet reading. Code on these threads must marshal back to
    ''' the UI thread, for example with Invoke, before it touches any control.
    ''' </summary>
    Private _GPSreadThread As Thread
    Private _APRSISreadThread As Thread

    ' Update check against the hosted latest.txt file.
    Private Const LatestBuildUrl As String = "https://www.aprs-updates.example/latest.txt"
    ''' <summary>
    ''' 15000 ms is 15 seconds. System.Threading.Timer runs its callback on a thread-pool thread,
    ''' and callbacks can overlap if one runs longer than the period.
    ''' </summary>
    Private Const UpdateCheckTimeoutMs As Integer = 15000
    Private _updateCheckTimer As System.Threading.Timer
    ''' <summary>
    ''' An Integer rather than a Boolean, because Interlocked.CompareExchange has an Integer
    ''' overload and none for Boolean.
    ''' </summary>
    Private _isUpdateCheckRunning As Integer

    Private _packetFilterForm As PacketFilterForm

    ' Single reused unread-message toast.
    Private _messageToast As MessageToastForm
    Private _lastToastGroup As String

    Private _authorMessages As AuthorMessageService
    Private _authorMessagesForm As AuthorMessagesForm
    Private _authorMessageToast As AuthorMessageToastForm
    Private _authorStatusLabel As ToolStripStatusLabel
    Private _authorStatusSeparator As ToolStripStatusLabel
    Private _authorPopupRetryTimer As System.Windows.Forms.Timer
    Private _authorBadgeCount As Integer
    ''' <summary>
    ''' 2000 ms is a two-second retry interval for the popup timer.
    ''' </summary>
    Private Const AuthorPopupRetryMs As Integer = 2000

    ' An APRS message may be at most 67 bytes.
    Friend Const MaximumMessageBytes As Integer = 67
    ''' <summary>
    ''' Example of the byte count: 60 ASCII letters plus 2 emoji take 60 + 2 × 4 = 68 bytes in
    ''' UTF-8, one more than the 67 allowed, even though the user sees only 62 characters.
    ''' </summary>
    Friend Const MessageByteLimitExplanation As String =
        "An APRS message has room for 67 bytes. Letters A-Z and digits take 1 byte, accented letters 2, Chinese characters 3 and emoji 4, so a message with those holds fewer characters."

    ' Transmit blocks (one per radio block or one APRS-IS line) already surfaced to
    ' the status log, so a block is reported once no matter how many used channels
    ' return the same error. Keyed by the block text.
    Private ReadOnly _reportedTransmitBlocks As New HashSet(Of String)

    ''' <summary>
    ''' The only two layout values; the thread layout keeps one conversation window per callsign in
    ''' _messageThreads.
    ''' </summary>
    Public Const MessagingLayoutSingle As String = "Single"
    Public Const MessagingLayoutThread As String = "Thread"

    ' Conversation form per callsign when the Thread layout is active.
    Private ReadOnly _messageThreads As New Dictionary(Of String, MessageThreadForm)
    Private _ansrvrGroupsForm As AnsrvrGroupsForm
    Private _lastToastCallsign As String

    ''' <summary>
    ''' Parenthesised reason texts that are shown next to a message that could not be sent.
    ''' </summary>
    Private Const MessageNotConnectedReasonText As String = "(not connected)"
    Private Const MessageNoPasscodeReasonText As String = "(not logged in with a passcode)"
    ''' <summary>
    ''' Motion data counts only if it is at most 30 seconds old, and no more than 500 stations are
    ''' tracked. _nmeaMotionLock is the object used to guard _nmeaMotionByStation.
    ''' </summary>
    Private Const NmeaMotionMaxAgeSeconds As Integer = 30
    Private Const NmeaMotionMaxStations As Integer = 500
    Private ReadOnly _nmeaMotionLock As New Object
    Private ReadOnly _nmeaMotionByStation As New Dictionary(Of String, NmeaMotion)
    ''' <summary>
    ''' Text shown for the Mic-E emergency status, which the Mic-E position format defines as one of
    ''' its message codes.
    ''' </summary>
    Private Const MicEEmergencyStatusText As String = "EMERGENCY"
    Private _stationInfoDefaultColor As Color
    ''' <summary>
    ''' 500 km/h is about 139 m/s, a ceiling on believable ground speed between two reports.
    ''' </summary>
    Private Const MaximumPlausibleSpeedKmh As Double = 500
    Private Const SpaceStationCallsign As String = "RS0ISS"
    ''' <summary>
    ''' 0.05 km is 50 m: an estimated course needs at least that much movement, from a position no
    ''' more than 10 minutes old, and 2000 is the entry count for cleanup of the course table.
    ''' </summary>
    Private Const EstimatedCourseMinimumDistanceKm As Double = 0.05
    Private Const EstimatedCourseMaximumAgeMinutes As Double = 10
    Private Const EstimatedCourseCleanupCount As Integer = 2000
    Private ReadOnly _estimatedCourses As New Dictionary(Of String, EstimatedCourse)
    ''' <summary>
    ''' A 10-second window given as a Double, so it can be compared directly with
    ''' TimeSpan.TotalSeconds.
    ''' </summary>
    Private Const BeaconCoalesceWindowSeconds As Double = 10
    Private _beaconSchedules As BeaconSchedule()
    ''' <summary>
    ''' Integer keys already reported as unavailable, so each one is logged only once; HashSet.Add
    ''' returns False for a key that is already present.
    ''' </summary>
    Private ReadOnly _reportedMicEUnavailable As New HashSet(Of Integer)

    ''' <summary>
    ''' The namespace URIs of the two published GPX schema versions, 1.0 and 1.1. An element is
    ''' matched by both its namespace and its local name, so each version needs its own URI.
    ''' </summary>
    Private Const Gpx10Namespace As String = "http://www.topografix.com/GPX/1/0"
    Private Const Gpx11Namespace As String = "http://www.topografix.com/GPX/1/1"
    Private Const UndeclaredPrefixNamespaceBase As String = "urn:pinpoint:undeclared-prefix:"
    ''' <summary>
    ''' These styles accept surrounding spaces, a sign and a decimal point, but no thousands
    ''' separators or exponents, so "-12.5" parses while "1,234.5" and "1e3" fail.
    ''' </summary>
    Private Const XmlDecimalStyles As NumberStyles = NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint
    Private ReadOnly _silentImportProblems As New List(Of String)
    Private _importedFilesForm As ImportedFilesForm
    Private _isMapContentChanged As Boolean
    Private _removeImportMenuItems As New List(Of ToolStripMenuItem)
    Private _removeImportSeparators As New List(Of ToolStripSeparator)
    Private _menuImport As GisImport
    ''' <summary>
    ''' Removal menu names are cut to 36 characters; TrackMenuIconEdit is a single pencil character
    ''' used as a menu prefix.
    ''' </summary>
    Private Const RemoveImportMenuNameLength As Integer = 36
    Private Const TrackMenuIconEdit As String = "✎"
    Private _saveImportMenuItem As ToolStripMenuItem
    Private _trackEditPalette As TrackEditPalette
    Private _trackEditRoute As GMapRoute
    Private _trackEditSession As GisImport
    ''' <summary>
    ''' The original styles of tracks opened for editing, stored so the edit session can restore
    ''' them.
    ''' </summary>
    Private ReadOnly _trackEditOriginals As New List(Of OriginalTrackStyle)
    Private _editTrackStyleMenuItem As ToolStripMenuItem

    ''' <summary>
    ''' A 1 second delay before connecting, a 10-second connect timeout, and a 4096-byte cap on the
    ''' length of an incoming line.
    ''' </summary>
    Private Const AprsIsConnectDelayMs As Integer = 1000
    Private Const AprsIsConnectTimeoutMs As Integer = 10000
    Private Const AprsIsCommMonitorPrefix As String = "[APRS-IS] "
    Private Const AprsIsMaxLineBytes As Integer = 4096
    Private Const MinVisibleTitleBarHeight As Integer = 40
    ''' <summary>
    ''' The text ends with a question, so it suits a Yes/No prompt before aircraft display is turned
    ''' on.
    ''' </summary>
    Private Const AircraftNoticeText As String =
        "Aircraft positions come from volunteer-operated receivers and free internet services." & vbCrLf & vbCrLf &
        "Coverage is incomplete, especially low to the ground and in mountains, and the information can be delayed. Some aircraft will not appear at all." & vbCrLf & vbCrLf &
        "Use this for general awareness only, never for flight safety or to direct aircraft." & vbCrLf & vbCrLf &
        "Turn on the aircraft display?"
    ''' <summary>
    ''' The channels already confirmed for aircraft relay, and the blocks already reported, so each
    ''' block is logged once.
    ''' </summary>
    Private _adsbAprsConfirmedChannels As String
    Private ReadOnly _reportedAdsbAprsBlocks As New HashSet(Of String)
    ''' <summary>
    ''' In the APRS object format, "*" marks a live object and "_" marks a killed one.
    ''' </summary>
    Private Const LiveObjectStatus As String = "*"
    Private Const KilledObjectStatus As String = "_"

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents AdsbStatusLabel As Windows.Forms.ToolStripStatusLabel
    Friend WithEvents IssSeparatorLabel As Windows.Forms.ToolStripStatusLabel
    Friend WithEvents IssStatusLabel As Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MsgSeparatorLabel As Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MsgStatusLabel As Windows.Forms.ToolStripStatusLabel

End Class
