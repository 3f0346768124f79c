Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports System.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' Draws one aircraft as a map marker: a hit box centred on its position, stacked status rings, a
''' type icon turned to its track, and a text label to the right. The constructor and later
''' refreshes both go through UpdateFrom, which caches the icon class, fill colour and label so that
''' OnRender only draws. The emergency, APRS, pinned and track-colour properties are set from
''' outside and are read on each render. The ring sizes depend on the hit box being 30 pixels wide,
''' because the drawing centre is worked out from half that width.
''' </summary>
Public NotInheritable Class AircraftMarker
    Inherits GMapMarker

    ''' <summary>
    ''' UpdateFrom sets the marker's Tag to this prefix followed by the aircraft's Hex value.
    ''' </summary>
    Public Const TagPrefix As String = "adsb:"

    Private Const HitSize As Integer = 30
    Private Const TrackRingRadius As Single = 15.0F
    Private Const TrackRingWidth As Single = 2.5F
    Private Const PinRingRadius As Single = 19.0F
    Private Const EmergencyCircleRadius As Single = 24.0F
    Private Const PinRingWidth As Single = 2.0F
    Private Const AprsCircleRadius As Single = 17.0F
    Private Const AprsCircleAlpha As Integer = 102
    Private Const LabelOffsetX As Single = 21.0F

    Private ReadOnly _library As AdsbIconLibrary
    Private _aircraft As AdsbAircraft
    Private _iconClass As AdsbIconClass
    Private _fillColor As Color
    Private _labelText As String = String.Empty

    Public Property TrackColor As Color = Color.Empty

    Public Property IsEmergency As Boolean

    Public Property IsPinned As Boolean

    Public Property IsSentToAprs As Boolean

    ''' <summary>
    ''' The base position is set here, and UpdateFrom sets it again, so every cached field is filled
    ''' before the first render.
    ''' </summary>
    Public Sub New(aircraft As AdsbAircraft, library As AdsbIconLibrary, nowUtc As DateTime, isMetric As Boolean)
        MyBase.New(New PointLatLng(aircraft.Latitude, aircraft.Longitude))
        _library = library
        Size = New Size(HitSize, HitSize)
        ' The offset of minus 15 is half of HitSize, so the 30 pixel box sits centred on the
        ' aircraft's coordinates.
        Offset = New Point(-15, -15)
        ToolTipMode = MarkerTooltipMode.Never
        UpdateFrom(aircraft, nowUtc, isMetric)
    End Sub

    Public ReadOnly Property Aircraft As AdsbAircraft
        Get
            Return _aircraft
        End Get
    End Property

    ''' <summary>
    ''' Each call replaces the aircraft and recomputes the tag, position, icon class, fill colour
    ''' and label together, so they always come from the same snapshot.
    ''' </summary>
    Public Sub UpdateFrom(aircraft As AdsbAircraft, nowUtc As DateTime, isMetric As Boolean)
        _aircraft = aircraft
        Tag = TagPrefix & aircraft.Hex
        Position = New PointLatLng(aircraft.Latitude, aircraft.Longitude)
        _iconClass = AdsbIconLibrary.Classify(aircraft)
        _fillColor = AdsbIconLibrary.GetFillColor(aircraft, nowUtc)
        _labelText = BuildLabel(aircraft)
    End Sub

    Public Overrides Sub OnRender(g As Graphics)
        ' LocalPosition is the box's top-left corner, and TrackRingRadius equals half of HitSize,
        ' so adding it gives the centre; for example, a corner at (100,40) gives a centre of
        ' (115,55).
        Dim cx As Single = LocalPosition.X + TrackRingRadius
        Dim cy As Single = LocalPosition.Y + TrackRingRadius

        ' Layers are drawn from the widest to the narrowest (emergency at 24, APRS at 17, pin at
        ' 19, track at 15), then the icon and the label, so each later layer paints over the
        ' earlier ones.
        If IsEmergency Then
            ' The caller's smoothing mode is saved and put back, so anti-aliasing does not leak
            ' into other drawing on the same Graphics.
            Dim smoothing = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using fill As New SolidBrush(Color.FromArgb(125, 255, 0, 0))
                ' Width and height of 48 are twice EmergencyCircleRadius.
                g.FillEllipse(fill, cx - EmergencyCircleRadius, cy - EmergencyCircleRadius, 48.0F, 48.0F)
            End Using
            Using pen As New Pen(Color.FromArgb(230, 220, 0, 0), 2.0F)
                g.DrawEllipse(pen, cx - EmergencyCircleRadius, cy - EmergencyCircleRadius, 48.0F, 48.0F)
            End Using
            g.SmoothingMode = smoothing
        End If

        If IsSentToAprs Then
            Dim smoothing = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using fill As New SolidBrush(Color.FromArgb(AprsCircleAlpha, Color.Yellow))
                g.FillEllipse(fill, cx - AprsCircleRadius, cy - AprsCircleRadius, 34.0F, 34.0F)
            End Using
            g.SmoothingMode = smoothing
        End If

        If IsPinned Then
            Dim smoothing = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using pen As New Pen(Color.Gold, 2.0F)
                g.DrawEllipse(pen, cx - PinRingRadius, cy - PinRingRadius, 38.0F, 38.0F)
            End Using
            g.SmoothingMode = smoothing
        End If

        If Not TrackColor.IsEmpty Then
            Dim smoothing = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using pen As New Pen(TrackColor, TrackRingWidth)
                g.DrawEllipse(pen, cx - TrackRingRadius, cy - TrackRingRadius, 30.0F, 30.0F)
            End Using
            g.SmoothingMode = smoothing
        End If

        _library.DrawAircraft(g, cx, cy, _iconClass, _aircraft.TrackDegrees, _fillColor)

        If _labelText.Length > 0 Then
            ' Line-feed characters are counted to get the label's height; for example, two lines
            ' with a line height of 12 give a top at cy minus 12, which centres the text on the
            ' icon.
            Dim lineCount As Integer = 1
            For Each ch As Char In _labelText
                If ch = ChrW(10) Then lineCount += 1
            Next

            _library.DrawLabel(g, _labelText, cx + LabelOffsetX, cy - _library.LabelLineHeight * lineCount / 2.0F)
        End If
    End Sub

    Private Shared Function BuildLabel(aircraft As AdsbAircraft) As String
        Return aircraft.DisplayName
    End Function

End Class
