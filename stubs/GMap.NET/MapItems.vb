' Stand-in for GMap.NET, written for PinPoint from the calls the program makes: overlays and the
' things drawn on them (markers, routes, polygons, tooltips), the map's enums and event delegates.
Imports System.Drawing.Imaging
Imports GMap.NET.ObjectModel
Imports GMap.NET.WindowsForms.ToolTips

Namespace Global.GMap.NET.WindowsForms

    Public Delegate Sub MarkerClickHandler(item As GMapMarker, e As MouseEventArgs)
    Public Delegate Sub MarkerHoverHandler(item As GMapMarker)
    Public Delegate Sub RouteClickHandler(item As GMapRoute, e As MouseEventArgs)
    Public Delegate Sub PolygonClickHandler(item As GMapPolygon, e As MouseEventArgs)
    Public Delegate Sub MapChangedHandler()
    Public Delegate Sub PositionChangedHandler(point As PointLatLng)

    ''' <summary>Values fixed: the program casts its Integer setting to this (0 hover, 2 always).</summary>
    Public Enum MarkerTooltipMode
        OnMouseOver = 0
        Never = 1
        Always = 2
    End Enum

    Public Enum HelperLineOptions
        DontShowHelperLines
    End Enum

    Public Enum ScaleModes
        ''' <summary>Whole zoom levels only.</summary>
        [Integer]
    End Enum

    Public NotInheritable Class ColorMatrixs
        Private Sub New()
        End Sub

        ''' <summary>Inverts red, green and blue; alpha is kept.</summary>
        Public Shared ReadOnly Negative As New ColorMatrix(New Single()() {
            New Single() {-1, 0, 0, 0, 0},
            New Single() {0, -1, 0, 0, 0},
            New Single() {0, 0, -1, 0, 0},
            New Single() {0, 0, 0, 1, 0},
            New Single() {1, 1, 1, 0, 1}})
    End Class

    ''' <summary>
    ''' A layer of the map. Its markers, routes and polygons are drawn in the order of the control's
    ''' Overlays; any change to them repaints the control that holds the overlay.
    ''' </summary>
    Public Class GMapOverlay
        Implements IDisposable

        Private _visible As Boolean = True

        Public Sub New(id As String)
            Me.Id = id
            Markers = New GMapItemCollection(Of GMapMarker)(AddressOf AttachMarker, AddressOf Changed)
            Routes = New GMapItemCollection(Of GMapRoute)(Nothing, AddressOf Changed)
            Polygons = New GMapItemCollection(Of GMapPolygon)(Nothing, AddressOf Changed)
        End Sub

        Public Property Id As String
        Public ReadOnly Property Markers As GMapItemCollection(Of GMapMarker)
        Public ReadOnly Property Routes As GMapItemCollection(Of GMapRoute)
        Public ReadOnly Property Polygons As GMapItemCollection(Of GMapPolygon)

        ''' <summary>A hidden overlay is neither drawn nor hit-tested.</summary>
        Public Property IsVisibile As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Changed()
            End Set
        End Property

        ''' <summary>The control whose Overlays hold this overlay.</summary>
        Friend Property Control As GMapControl

        Friend Sub Changed()
            Control?.RequestRepaint()
        End Sub

        Private Sub AttachMarker(marker As GMapMarker, added As Boolean)
            If added Then
                marker.Overlay = Me
            ElseIf marker.Overlay Is Me Then
                marker.Overlay = Nothing
            End If
        End Sub

        ''' <summary>Empties the three collections without disposing the items.</summary>
        Public Sub Clear()
            Markers.Clear()
            Routes.Clear()
            Polygons.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub
    End Class

    ''' <summary>
    ''' A point item drawn by its subclass. The control sets LocalPosition (the top-left of the
    ''' Size box in control pixels: the projected Position plus Offset) before each OnRender.
    ''' </summary>
    Public MustInherit Class GMapMarker
        Implements IDisposable

        Private _position As PointLatLng
        Private _visible As Boolean = True
        Private _toolTipText As String

        Protected Sub New(pos As PointLatLng)
            _position = pos
        End Sub

        Public Property Position As PointLatLng
            Get
                Return _position
            End Get
            Set(value As PointLatLng)
                _position = value
                Overlay?.Changed()
            End Set
        End Property

        Public Property LocalPosition As Point
        ''' <summary>The marker's anchor in control pixels (the projected Position).</summary>
        Public Property ToolTipPosition As Point
        Public Property Size As Size
        Public Property Offset As Point
        Public Property Tag As Object
        Public Property IsHitTestVisible As Boolean = True
        Public Property ToolTip As GMapToolTip
        Public Property ToolTipMode As MarkerTooltipMode = MarkerTooltipMode.OnMouseOver

        Public Property IsVisible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Overlay?.Changed()
            End Set
        End Property

        ''' <summary>Setting text on a marker without a tooltip gives it the default text box.</summary>
        Public Property ToolTipText As String
            Get
                Return _toolTipText
            End Get
            Set(value As String)
                _toolTipText = value
                If ToolTip Is Nothing AndAlso Not String.IsNullOrEmpty(value) Then ToolTip = New GMapTextToolTip(Me)
            End Set
        End Property

        Friend Overlay As GMapOverlay

        Public Overridable Sub OnRender(g As Graphics)
        End Sub

        ''' <summary>The base holds nothing to release; subclasses free their own drawing objects.</summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>An open line through its points.</summary>
    Public Class GMapRoute
        Inherits MapRoute
        Implements IDisposable

        Public Sub New(points As IEnumerable(Of PointLatLng), name As String)
            MyBase.New(points, name)
        End Sub

        ''' <summary>Each route has its own default pen, since the program disposes pens it replaces.</summary>
        Public Property Stroke As Pen = New Pen(Color.FromArgb(160, Color.Blue), 3)
        ''' <summary>Only hit-testable routes raise OnRouteClick.</summary>
        Public Property IsHitTestVisible As Boolean

        ''' <summary>The program disposes the pens it sets; nothing else is held.</summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A closed ring, filled then outlined; two points draw as a line.</summary>
    Public Class GMapPolygon
        Inherits MapRoute
        Implements IDisposable

        Public Sub New(points As List(Of PointLatLng), name As String)
            MyBase.New(points, name)
        End Sub

        Public Property Stroke As Pen = New Pen(Color.FromArgb(160, Color.Blue), 2)
        Public Property Fill As Brush = New SolidBrush(Color.FromArgb(40, Color.Blue))
        ''' <summary>Only hit-testable polygons raise OnPolygonClick.</summary>
        Public Property IsHitTestVisible As Boolean
        Public Property IsVisible As Boolean = True
        Public Property Tag As Object

        ''' <summary>The program disposes the pens and brushes it sets; nothing else is held.</summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Draws a marker's ToolTipText; the control calls OnRender after the markers of the marker's
    ''' overlay when the marker's ToolTipMode asks for it.
    ''' </summary>
    Public Class GMapToolTip
        Private Shared ReadOnly DefaultFont As New Font(FontFamily.GenericSansSerif, 9.0F)

        Public Sub New(marker As GMapMarker)
            Me.Marker = marker
        End Sub

        Public ReadOnly Property Marker As GMapMarker
        Public Property Format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        Public Property Font As Font = DefaultFont

        Public Overridable Sub OnRender(g As Graphics)
        End Sub
    End Class

End Namespace

Namespace Global.GMap.NET.WindowsForms.ToolTips

    ''' <summary>
    ''' The default tooltip: a pale box above and right of the marker's anchor, joined to it by a
    ''' line, holding the text (one or more lines) in the tooltip's Font and Format.
    ''' </summary>
    Public Class GMapTextToolTip
        Inherits GMapToolTip

        Public Sub New(marker As GMapMarker)
            MyBase.New(marker)
        End Sub

        Public Overrides Sub OnRender(g As Graphics)
            Dim text = Marker.ToolTipText
            If String.IsNullOrEmpty(text) Then Return
            Dim textSize = g.MeasureString(text, Font, New SizeF(Single.MaxValue, Single.MaxValue), Format)
            Dim anchor = Marker.ToolTipPosition
            Dim box As New RectangleF(anchor.X + 12, anchor.Y - 12 - textSize.Height - 6, textSize.Width + 10, textSize.Height + 6)
            Using back As New SolidBrush(Color.FromArgb(230, Color.White)), border As New Pen(Color.DimGray), ink As New SolidBrush(Color.Black)
                g.DrawLine(border, anchor.X, anchor.Y, box.Left, box.Bottom)
                g.FillRectangle(back, box)
                g.DrawRectangle(border, box.X, box.Y, box.Width, box.Height)
                g.DrawString(text, Font, ink, box, Format)
            End Using
        End Sub
    End Class

End Namespace

Namespace Global.GMap.NET.WindowsForms.Markers

    ''' <summary>
    ''' PinPoint imports this namespace but uses no type from it; VB wants an imported namespace to
    ''' hold a public type.
    ''' </summary>
    Public NotInheritable Class GMarkerNamespace
        Private Sub New()
        End Sub
    End Class

End Namespace
