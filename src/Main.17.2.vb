' Nested data holders for the Main form: a per-TNC credit count, a queued message awaiting another
' send attempt, an APRS object definition, a track display style and tallies for a GeoJSON import,
' with no logic beyond one summing property.
Imports System.Collections.Concurrent
Imports System.IO.Ports
Imports System.Media
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Web
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security.Cryptography
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms.ToolTips
Imports Newtonsoft.Json.Linq

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

#Region "Declarations"
    ''' <summary>
    ''' Remaining is the only field that can change after construction; TncNumber is fixed by the
    ''' constructor.
    ''' </summary>
    Private NotInheritable Class CourtesyCredit
        Public Remaining As Integer
        Public ReadOnly TncNumber As Integer
        Public Sub New(remainingValue As Integer, tncNumberValue As Integer)
            Me.Remaining = remainingValue
            Me.TncNumber = tncNumberValue
        End Sub
    End Class
    ''' <summary>
    ''' Unless set otherwise, a new retry targets TNC 1 with zero retries, and NextRetryAt holds
    ''' Date's default value.
    ''' </summary>
    Private Class PendingRetry
        Public Property ToCall As String
        Public Property Body As String
        Public Property MsgNumber As String
        Public Property Source As dataSource
        Public Property TncNumber As Integer = 1
        Public Property RetryCount As Integer = 0
        Public Property NextRetryAt As Date
    End Class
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
        Public lastBeacon As Date
        Public tag As String
        ''' <summary>
        ''' One flag per output path (TNC 1, TNC 2, APRS-IS), each set independently.
        ''' </summary>
        Public isSentOnTnc1 As Boolean
        Public isSentOnTnc2 As Boolean
        Public isSentToAprsIs As Boolean
    End Class
    Private Class TrackImportStyle
        Public Property Color As System.Drawing.Color
        Public Property Width As Single
        Public Property Opacity As Integer
    End Class
    Private Class GeoJsonImportCounters
        Public Markers As Integer = 0
        Public Lines As Integer = 0
        Public Polygons As Integer = 0
        Public Skipped As Integer = 0
        ''' <summary>
        ''' Skipped is left out, so 2 markers, 1 line, 0 polygons and 3 skipped give a Total of 3.
        ''' </summary>
        Public ReadOnly Property Total As Integer
            Get
                Return Markers + Lines + Polygons
            End Get
        End Property
    End Class
#End Region

End Class
