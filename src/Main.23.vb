Imports System.ComponentModel
Imports System.Globalization
Imports System.IO.Ports
Imports System.Net.Http
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Web
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports PinPoint.NexRad
Imports PinPoint.WeatherWarnings
Imports PinPoint.WildfireOverlay

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter
    Public Const BUILD As String = "261110"
    ''' <summary>
    ''' Auto charset makes the sound name marshal as Unicode on current Windows. dwFlags takes the
    ''' SND_ constants below, combined with Or.
    ''' </summary>
    Private Declare Auto Function PlaySound Lib "winmm.dll" Alias "PlaySound" (ByVal lpszSoundName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' With uiFlags 0 this returns the process's GDI object count, and with 1 its USER object
    ''' count. It returns 0 on failure.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetGuiResources")>
    Private Shared Function GetGuiResources(ByVal hProcess As IntPtr, ByVal uiFlags As UInteger) As UInteger
    End Function

    ' Dual TNC Support
    ' Deduplicates position/weather reports across TNCs

    ''' <summary>
    ''' Chr below 128 gives the same character under any code page. 0x03 is Ctrl-C, 0x0D is carriage
    ''' return and 0x1B is escape.
    ''' </summary>
    Public Const CTRL_C As String = Chr(&H3)
    Public Const CR As String = Chr(&HD)
    Public Const ESC As String = Chr(&H1B)

    Private Const LatestBuildUrl As String = "https://www.pinpointaprs.example/latest.txt"
    Private Const AuthorStatusToolTipNoUnread As String =
            "Notes from Sam, MELDEZO - click to open"

    ''' <summary>
    ''' This text repeats the number 67 as a literal. It must be changed along with
    ''' MaximumMessageBytes, or the explanation will disagree with the limit.
    ''' </summary>
    Friend Const MessageByteLimitExplanation As String =
        "An APRS message has room for 67 bytes. Letters A-Z and digits " &
        "take 1 byte, accented letters 2, Chinese characters 3 and " &
        "emoji 4, so a message with those holds fewer characters."

    'text shown when a message that can't be sent is deferred, a status
    'code that leads into the parenthetical reason the Send dialog
    'builds ("Entire message deferred (not connected)").
    ''' <summary>
    ''' 500 km/h is about 8.3 km per minute, or 139 m per second.
    ''' </summary>
    Private Const MaximumPlausibleSpeedKmh As Double = 500.0
    Private Const EstimatedCourseMaximumAgeMinutes As Double = 10.0
    Private Const BeaconCoalesceWindowSeconds As Double = 10.0

    'number styles used to parse rte/lat/lon numbers in gpx files

    'Required by the Windows Form Designer

End Class
