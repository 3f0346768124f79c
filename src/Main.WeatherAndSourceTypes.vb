Option Strict On

Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Drawing.Drawing2D
Imports System.Timers
Imports System.Drawing.Imaging
Imports GMap.NET.CacheProviders
Imports Newtonsoft.Json
Imports System.Net.Http

Partial Public Class Main

    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    ''' <summary>
    ''' Every weather field is held as a String, so values are stored as given and no unit
    ''' conversion or numeric check happens in this structure.
    ''' </summary>
    Structure Weather
        Dim WindDirection As String
        Dim WindSpeed As String
        Dim Gust As String
        Dim Temperature As String
        Dim RainfallHour As String
        Dim Rainfall24Hours As String
        Dim RainfallMidnight As String
        Dim Humidity As String
        Dim Pressure As String
        Dim Snowfall As String
    End Structure

    Enum dataSource
       RF
       APRSIS
    End Enum

    Enum gpsFormat

      decimalDegrees
      degreesDecimalMinutes
      degreesMinutesSeconds

    End Enum

End Class

''' <summary>
''' Custom GMapMarker representing the local weather station with a bitmap image of Weather Symbol
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class LocalWeatherMarker : Inherits GMapMarker

   ' Core identifiers for table/symbol composition
   Private Const PrimaryTable As String = "/"
   ''' <summary>
   ''' Combined with the overlay character or PrimaryTable to pick the bitmap from getIcon.
   ''' </summary>
   Private Const WeatherSymbol As String = "_"

   ' Opacity level applied when rendering stale markers
   Private Const StaleOpacity As Single = 0.6F

   ' Indicates whether the local marker is stale
   Private _IsStale As Boolean

   ' Resolved bitmap used for rendering on the map
   Private _image As Bitmap

   ' Attributes applied when rendering stale markers
   Private _staleAttributes As ImageAttributes

   ''' <summary>
   ''' Gets or sets indicating whether marker weather data is stale.
   ''' </summary>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Property IsStale As Boolean
      Get
         Return _IsStale
      End Get
      Set(value As Boolean)
         _IsStale = value
      End Set
   End Property

   ''' <summary>
   ''' Creates a new instance of LocalWeatherMarker, applying a stale visual effect when requested.
   ''' </summary>
   ''' <param name="location">Earth coordinates.</param>
   ''' <param name="overlay">Decoration for the marker.</param>
   ''' <param name="iconSize">Size of the icon in pixels.</param>
   ''' <remarks></remarks>
   Public Sub New(location As PointLatLng, overlay As String, iconSize As Integer)
      ' The base class stores the location; the remaining steps set up the image, the stale
      ' attributes and the size.
      MyBase.new(location)

      ' Fallback to primary table when overlay input is invalid
      _image = getIcon(If(IsValidOverlay(overlay), overlay, PrimaryTable), WeatherSymbol, 90)

      ' The first three rows set every output colour channel to 0.3R + 0.59G + 0.11B, which gives
      ' a grey image, and the fourth row scales alpha by StaleOpacity. An opaque pure red pixel
      ' (255,0,0,255) becomes about (77,77,77,153).
      Dim colors As New ColorMatrix(New Single()() {
         New Single() {0.3F, 0.3F, 0.3F, 0, 0},
         New Single() {0.59F, 0.59F, 0.59F, 0, 0},
         New Single() {0.11F, 0.11F, 0.11F, 0, 0},
         New Single() {0, 0, 0, StaleOpacity, 0},
         New Single() {0, 0, 0, 0, 1}
      })

      _staleAttributes = New ImageAttributes()
      _staleAttributes.SetColorMatrix(colors)

      ' Offset is negative half the size, so the icon is centred on the location. With iconSize 32
      ' the offset is (-16,-16). Integer division means 33 also gives -16.
      Size = New Size(iconSize, iconSize)
      Offset = New Point(-iconSize \ 2, -iconSize \ 2)
   End Sub

   Friend Shared Function IsValidOverlay(overlay As String) As Boolean
      If overlay Is Nothing OrElse overlay.Length <> 1 Then
         Return False
      End If

      Dim c = overlay(0)
      ' The comparisons are plain character ranges, so lowercase letters, punctuation and
      ' non-ASCII characters are rejected.
      Return (c >= "A"c AndAlso c <= "Z"c) OrElse
         (c >= "0"c AndAlso c <= "9"c)
   End Function

   Public Overrides Sub OnRender(g As Graphics)
      If _image IsNot Nothing Then
         ' The rectangle uses the marker Size, so the bitmap is scaled to iconSize square whatever
         ' its pixel size.
         Dim rect As New Rectangle(LocalPosition.X, LocalPosition.Y, Size.Width, Size.Height)

         If IsStale Then
            ' The whole bitmap is the source, drawn through the grey and faded attributes.
            ' Changing IsStale only takes effect on the next render.
            g.DrawImage(_image, rect, 0, 0, _image.Width, _image.Height, GraphicsUnit.Pixel, _staleAttributes)
         Else
            g.DrawImage(_image, rect)
         End If
      End If
   End Sub

   Public Overrides Sub Dispose()
      ' _image is cleared before it is disposed, so a later OnRender skips drawing. The null
      ' checks make a second Dispose harmless.
      Dim img = _image
      _image = Nothing
      If img IsNot Nothing Then img.Dispose()
      If _staleAttributes IsNot Nothing Then _staleAttributes.Dispose()
      _staleAttributes = Nothing

      MyBase.Dispose()
   End Sub

End Class
