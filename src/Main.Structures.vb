Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports GMap.NET.WindowsForms
Imports PinPoint.NexRad
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Net.Mail

Partial Public Class Main
    Inherits Form
    Implements IMessageFilter
    ''' <summary>
    ''' Both delegate types take one string and return nothing, so any method matching that
    ''' signature can be wrapped and invoked through them.
    ''' </summary>
    Public Delegate Sub ProcessAPRSISData(message As String)
    Public Delegate Sub ProcessSerialData(message As String)
    ''' <summary>
    ''' Pairs an integer course with the latitude, longitude and time it was worked out for.
    ''' </summary>
    Private Structure EstimatedCourse
        Public Course As Integer
        Public Latitude As Double
        Public Longitude As Double
        Public EstimatedAt As DateTime
    End Structure
#Region "GPS - NMEA Data Strutures"
    ''' <summary>
    ''' Course and speed are whole numbers, with speed in miles per hour, and the receive time is
    ''' kept as UTC.
    ''' </summary>
    Private Structure NmeaMotion
        Public Course As Integer
        Public SpeedMph As Integer
        Public ReceivedUtc As DateTime
    End Structure
#End Region
#Region "Other Data Structures"
    ''' <summary>
    ''' Report is a structure, so reading one out of a collection gives a copy; changing the copy
    ''' does not change the stored entry until it is written back.
    ''' </summary>
    Public Structure Report
        Public callsign As String
        Public symbol As MapIcon
        Public direct As Boolean
        Public range As Double
        Public trackEnabled As Boolean
        Public latitude As Double
        Public longitude As Double
        Public altitude As Double
        Public lastHeard As DateTime
        Public trackingColor As Color
        ''' <summary>
        ''' Like the string fields, this array is Nothing in a new Report until something assigns
        ''' it.
        ''' </summary>
        Public trackingPolygons As GMapPolygon()
        Public tacticalcallsign As String
        Public group As String
        Public unprotoPath As String
        Public comment As String
        Public source As dataSource
        Public tncNumber As Integer
        Public isEmergency As Boolean
    End Structure
    Private Structure StationWeather
        Public Report As Weather
        Public ReceivedAt As DateTime
    End Structure
    ''' <summary>
    ''' The valid flag records whether the other fields hold a usable result, so check it before
    ''' reading them.
    ''' </summary>
    Public Structure MicE
        Public latitude As Double
        Public longitude As Double
        Public speed As Integer
        Public course As Integer
        Public altitude As Integer
        Public text As String
        Public status As String
        Public symbolCode As String
        Public symbolTable As String
        Public valid As Boolean
    End Structure
    Public Structure PHG_CSE_SPD
        Public power As Integer
        Public height As Integer
        Public gain As Double
        Public directivity As String
        Public course As Integer
        Public speed As Integer
        Public rate As Integer
        Public range As Double
    End Structure
    ''' <summary>
    ''' Unlike Report, APRSObject is a class, so every holder of a reference sees the same instance
    ''' and any change made through one of them. The three send flags are independent, so one object
    ''' can go out on both TNCs and to APRS-IS.
    ''' </summary>
    Public Class APRSObject
        Public objectName As String
        Public showTooltip As Boolean
        Public symbol As MapIcon
        Public symboltable As String
        Public symbolID As String
        Public comment As String
        Public intervalMinutes As Integer
        Public latitude As Double
        Public longitude As Double
        Public altitude As Double
        Public lastBeacon As DateTime
        Public tag As String
        Public isSentOnTnc1 As Boolean
        Public isSentOnTnc2 As Boolean
        Public isSentToAprsIs As Boolean
    End Class
    ''' <summary>
    ''' TncNumber is fixed by the constructor, while Remaining stays writable.
    ''' </summary>
    Private NotInheritable Class CourtesyCredit
        Public Remaining As Integer
        Public ReadOnly TncNumber As Integer
        Public Sub New(remainingCredits As Integer, tncNum As Integer)
            Remaining = remainingCredits
            TncNumber = tncNum
        End Sub
    End Class
    ''' <summary>
    ''' A new entry defaults to TNC 1 with a retry count of zero. NextRetryAt is DateTime.MinValue
    ''' until it is set.
    ''' </summary>
    Private Class PendingRetry
        Public Property ToCall As String
        Public Property Body As String
        Public Property MsgNumber As String
        Public Property Source As dataSource
        Public Property TncNumber As Integer = 1
        Public Property RetryCount As Integer = 0
        Public Property NextRetryAt As DateTime
    End Class
    ''' <summary>
    ''' Pairs the text of a packet with the time it was last heard.
    ''' </summary>
    Public Structure Dedupe
        Public packet As String
        Public lastHeard As DateTime
    End Structure
    ''' <summary>
    ''' Ask is the first member, so it has value 0 and is what an unassigned ExportScope holds.
    ''' </summary>
    Private Enum ExportScope
        Ask
        Additions
        Everything
    End Enum
    Private Class TrackImportStyle
        Public Property Color As Color
        Public Property Width As Single
        Public Property Opacity As Integer
    End Class
    Private Class GeoJsonImportCounters
        Public Markers As Integer = 0
        Public Lines As Integer = 0
        Public Polygons As Integer = 0
        Public Skipped As Integer = 0
        ''' <summary>
        ''' Skipped is left out, so 3 markers, 2 lines, 1 polygon and 4 skipped give a Total of 6.
        ''' </summary>
        Public ReadOnly Property Total As Integer
            Get
                Return Markers + Lines + Polygons
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Holds a route with its colour as an ARGB integer, its width and its dash style.
    ''' </summary>
    Private NotInheritable Class OriginalTrackStyle
        Friend Route As GMapRoute
        Friend ColorArgb As Integer
        Friend Width As Single
        Friend Dash As DashStyle
    End Class
#End Region
End Class
