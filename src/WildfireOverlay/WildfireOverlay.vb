Imports System.Text

Namespace WildfireOverlay

''' <summary>
''' Visual constants for each wildfire <c>INCIDENTTYPECATEGORY</c> code from
''' the Wildland Fire Incident Locations layer.
''' <para>
''' Colors are semi-transparent so urban background terrain remains visible
''' beneath each fire polygon, preserving geographic context.
''' </para>
''' </summary>
Public Class FireStyle

    ' ── Properties ──────────────────────────────────────────────────────────────
    Public ReadOnly Property FillColor As Color
    ''' <summary>
    ''' Fill and border share a hue but differ in alpha: every style here uses 110 for the fill and
    ''' 200 for the border.
    ''' </summary>
    Public ReadOnly Property BorderColor As Color
    ''' <summary>
    ''' ShortLabel is the compact capitals tag DisplayLabel falls back to for an unnamed perimeter.
    ''' TypeName is the readable category name shown as the detail form's subtitle.
    ''' </summary>
    Public ReadOnly Property ShortLabel As String
    Public ReadOnly Property TypeName As String

    ' ── Constructor ─────────────────────────────────────────────────────────────
    Public Sub New(fill As Color, border As Color, shortLbl As String, typeName As String)
        ' All four properties are read-only and assigned only here, so a style never changes after
        ' construction.
        Me.FillColor = fill
        Me.BorderColor = border
        Me.ShortLabel = shortLbl
        Me.TypeName = typeName
    End Sub

    ' ── Styles ──────────────────────────────────────────────────────────────────

    ' ── Containment mop-up visual progression ───────────────────────────────────
    ' Threshold at which we begin fading the active fire-type color toward
    ' neutral gray. At 100% the style flips entirely to ContainedStyle.
    ' Tweakable — the wildland Command Center Dashboard docs describe 85%/90%
    ' as the typical mop-up threshold; 90% is used here.
    Public Const MopUpMinimumContainment As Double = 90.0

    ' Maximum blend toward gray in the mop-up zone. 0.7 means the rendered
    ' color is 70% desaturated/lightened; 30% of the active type color
    ' bleeds through. Sweet spot: clearly "slowing down" without erasing the
    ' fire's POO type identity entirely.
    Private Const MopUpGrayBlend As Double = 0.7

    ''' <summary>Grey style used for fires at 100% containment.</summary>
    Public Shared ReadOnly Property ContainedStyle As FireStyle
        Get
            ' A new instance is built on every read, which is why ForFire holds it in a local
            ' before using it twice.
            Return New FireStyle(
                fill:=Color.FromArgb(110, 128, 128, 128),
                border:=Color.FromArgb(200, 90, 90, 90),
                shortLbl:="CONTAINED",
                typeName:="Contained Fire")
        End Get
    End Property


    ''' <summary>
    ''' Returns the appropriate FireStyle for a fire based on both its POO
    ''' IncidentTypeCategory and its PercentContained. Centralizes the
    ''' "should we mop-up the color?" decision so callers don't have to.
    ''' <para>
    ''' Behavior:
    ''' - PercentContained >= 100       → grey ContainedStyle
    ''' - PercentContained >= 90        → ForCategory color blended toward grey
    ''' - PercentContained < 90         → ForCategory color, unchanged
    ''' </para>
    ''' </summary>
    Public Shared Function ForFire(category As String, percentContained As Double) As FireStyle
        ' This check comes first, so 100 or more always gives the CONTAINED style and label,
        ' whatever the category.
        If percentContained >= 100.0 Then Return ContainedStyle

        Dim baseStyle = ForCategory(category)
        ' Below 90, including the -1 unknown value WildfirePerimeter starts with, the category
        ' style comes back unchanged; exactly 90 enters the blend.
        If percentContained < MopUpMinimumContainment Then Return baseStyle

        ' Mop-up zone: blend the active fire-type color toward grey so the
        ' map visibly fades from "this fire is growing" to "this fire is
        ' being put out" to "this fire is contained." Border color blends
        ' independently from the fill, since the border carries the brighter
        ' fire-type identity (matches ForCategory's alpha invariant).
        Dim contained = ContainedStyle
        ' Worked example for WF at 95%: the fill (110,255,0,0) blended toward (110,128,128,128)
        ' gives (110,166,90,90), and the border (200,180,0,0) toward (200,90,90,90) gives
        ' (200,117,63,63). ShortLabel and TypeName stay the category's own.
        Return New FireStyle(
            fill:=BlendToward(baseStyle.FillColor, contained.FillColor),
            border:=BlendToward(baseStyle.BorderColor, contained.BorderColor),
            shortLbl:=baseStyle.ShortLabel,
            typeName:=baseStyle.TypeName)
    End Function

    ''' <summary>
    ''' Blends a source color toward a target (grey) by MopUpGrayBlend.
    ''' Alpha of the source is preserved so the mop-up transition reads as
    ''' a clean lightening, not a transparency change.
    ''' </summary>
    Private Shared Function BlendToward(source As Color, target As Color) As Color
        ' keep is 0.3, so each channel is 30% source plus 70% target. The result lies between the
        ' two inputs and therefore stays within 0–255.
        Dim keep As Double = 1.0 - MopUpGrayBlend
        ' CInt rounds each mixed channel to the nearest integer rather than truncating; for
        ' example, 89.6 becomes 90.
        Return Color.FromArgb(
            source.A,
            CInt(source.R * keep + target.R * MopUpGrayBlend),
            CInt(source.G * keep + target.G * MopUpGrayBlend),
            CInt(source.B * keep + target.B * MopUpGrayBlend))
    End Function

    ''' <summary>
    ''' Returns the FireStyle for a given <c>IncidentTypeCategory</c> code.
    ''' Unknown codes fall back to a generic gray style.
    ''' </summary>
    Public Shared Function ForCategory(category As String) As FireStyle
        ' Nothing becomes empty, then the code is upper-cased and trimmed, so " wf " and "Wf" both
        ' match WF. Any other code, including empty, falls to the grey default.
        Select Case (If(category, "")).ToUpperInvariant().Trim()
            Case "WF"
                ' Every call allocates a new FireStyle, so two calls never return the same
                ' instance.
                Return New FireStyle(
                    fill:=Color.FromArgb(110, 255, 0, 0),
                    border:=Color.FromArgb(200, 180, 0, 0),
                    shortLbl:="WILDFIRE",
                    typeName:="Wildfire")
            Case "RX"
                Return New FireStyle(
                    fill:=Color.FromArgb(110, 255, 170, 0),
                    border:=Color.FromArgb(200, 180, 120, 0),
                    shortLbl:="PRESC BURN",
                    typeName:="Prescribed Fire")
            Case "CX"
                Return New FireStyle(
                    fill:=Color.FromArgb(110, 169, 0, 230),
                    border:=Color.FromArgb(200, 110, 0, 160),
                    shortLbl:="COMPLEX",
                    typeName:="Incident Complex")
            Case Else
                ' The fallback border (80,80,80) is darker than ContainedStyle's (90,90,90), so an
                ' unknown category still differs slightly from a contained fire.
                Return New FireStyle(
                    fill:=Color.FromArgb(110, 128, 128, 128),
                    border:=Color.FromArgb(200, 80, 80, 80),
                    shortLbl:="FIRE",
                    typeName:="Wildland Fire")
        End Select
    End Function

End Class

''' <summary>
''' All-fields data model for a single wildfire perimeter (WFIGS POO layer).
''' <para>
''' <c>FULL_IRWINID</c> is the stable unique key across all WFIGS polygon layers.
''' The WFIGS POO layer contributes additional management metadata: the managing
''' agency name, how the perimeter was mapped, and the overall containment status.
''' </para>
''' <para>
''' All WFIGS date fields are stored as UTC after construction; the GIS
''' service returns epoch-ms values which the constructor converts to UTC.
''' </para>
''' </summary>
Public Class WildfirePerimeter

    ' ── Backing fields ───────────────────────────────────────────────────────────
    Private _IncidentName As String = ""
    ''' <summary>
    ''' Strings start empty rather than Nothing, so the String.IsNullOrEmpty checks in the display
    ''' properties treat unset fields as absent.
    ''' </summary>
    Private _IncidentTypeCategory As String = ""
    ''' <summary>
    ''' Both acre fields start at 0, which BestAcres, AcresDisplay and DisplayLabel read as no known
    ''' size.
    ''' </summary>
    Private _GISAcres As Double = 0.0
    Private _AutoCalcAcres As Double = 0.0
    ''' <summary>
    ''' -1 marks unknown containment: ContainmentDisplay reports it as unknown, and ForFire returns
    ''' the category style unblended for it.
    ''' </summary>
    Private _PercentContained As Double = -1.0
    Private _MapMethod As String = ""
    ''' <summary>
    ''' DateTime.MinValue is the not-set value for every date field, and each Local property returns
    ''' an empty string for it instead of formatting it.
    ''' </summary>
    Private _DateCurrent As DateTime = DateTime.MinValue
    Private _PolygonDateTime As DateTime = DateTime.MinValue
    Private _ICS209ReportDateTime As DateTime = DateTime.MinValue
    Private _FireDiscoveryDateTime As DateTime = DateTime.MinValue
    Private _IrwinId As String = ""
    Private _ManagementOrg As String = ""
    ''' <summary>
    ''' The list starts empty, but the setter accepts any list, including Nothing.
    ''' </summary>
    Private _Polygon As List(Of GMap.NET.PointLatLng) = New List(Of GMap.NET.PointLatLng)

    ' ── Public Properties ───────────────────────────────────────────────────────
    Public Property IncidentName As String
        Get
            ' Like every property below, the getter and setter pass straight through to the
            ' backing field with no validation or normalisation.
            Return _IncidentName
        End Get
        Set(value As String)
            _IncidentName = value
        End Set
    End Property

    Public Property IncidentTypeCategory As String
        Get
            Return _IncidentTypeCategory
        End Get
        Set(value As String)
            _IncidentTypeCategory = value
        End Set
    End Property

    Public Property GISAcres As Double
        Get
            Return _GISAcres
        End Get
        Set(value As Double)
            _GISAcres = value
        End Set
    End Property

    Public Property AutoCalcAcres As Double
        Get
            Return _AutoCalcAcres
        End Get
        Set(value As Double)
            _AutoCalcAcres = value
        End Set
    End Property

    Public Property PercentContained As Double
        Get
            Return _PercentContained
        End Get
        Set(value As Double)
            _PercentContained = value
        End Set
    End Property

    Public Property MapMethod As String
        Get
            Return _MapMethod
        End Get
        Set(value As String)
            _MapMethod = value
        End Set
    End Property

    Public Property DateCurrent As DateTime
        Get
            Return _DateCurrent
        End Get
        Set(value As DateTime)
            _DateCurrent = value
        End Set
    End Property

    Public Property PolygonDateTime As DateTime
        Get
            Return _PolygonDateTime
        End Get
        Set(value As DateTime)
            _PolygonDateTime = value
        End Set
    End Property

    Public Property ICS209ReportDateTime As DateTime
        Get
            Return _ICS209ReportDateTime
        End Get
        Set(value As DateTime)
            _ICS209ReportDateTime = value
        End Set
    End Property

    Public Property FireDiscoveryDateTime As DateTime
        Get
            Return _FireDiscoveryDateTime
        End Get
        Set(value As DateTime)
            _FireDiscoveryDateTime = value
        End Set
    End Property

    Public Property IrwinId As String
        Get
            Return _IrwinId
        End Get
        Set(value As String)
            _IrwinId = value
        End Set
    End Property

    Public Property ManagementOrg As String
        Get
            Return _ManagementOrg
        End Get
        Set(value As String)
            _ManagementOrg = value
        End Set
    End Property

    Public Property Polygon As List(Of GMap.NET.PointLatLng)
        Get
            Return _Polygon
        End Get
        Set(value As List(Of GMap.NET.PointLatLng))
            _Polygon = value
        End Set
    End Property

    ' ── Computed Display Properties ─────────────────────────────────────────────
    Public ReadOnly Property TypeName As String
        Get
            ' Derived on each read from the current category code through ForCategory, so changing
            ' IncidentTypeCategory changes it immediately.
            Return FireStyle.ForCategory(IncidentTypeCategory).TypeName
        End Get
    End Property

    Public ReadOnly Property BestAcres As Double
        Get
            ' AutoCalcAcres wins whenever it is positive. Otherwise GISAcres is returned even if
            ' it is zero or negative, which the display properties treat as unknown.
            Return If(AutoCalcAcres > 0.0, AutoCalcAcres, GISAcres)
        End Get
    End Property

    Public ReadOnly Property AcresDisplay As String
        Get
            Dim acres As Double = BestAcres
            If acres <= 0.0 Then Return "size unknown"
            ' For example, 1234.6 formats as "1,235 acres"; N0 uses the current culture's group
            ' separator.
            Return String.Format("{0:N0} acres", acres)
        End Get
    End Property

    Public ReadOnly Property ContainmentDisplay As String
        Get
            If PercentContained < 0.0 Then Return "containment unknown"
            ' For example, 42 gives "42% contained" and 0 still gives "0% contained"; only
            ' negatives hit the unknown text above.
            Return String.Format("{0:N0}% contained", PercentContained)
        End Get
    End Property

    Public ReadOnly Property UpdatedLocal As String
        Get
            If DateCurrent = DateTime.MinValue Then Return ""
            ' Conversion to local time happens only here on read, so the stored value stays as
            ' assigned.
            Return functions.FormatLocalDateTime(DateCurrent.ToLocalTime(), False)
        End Get
    End Property

    Public ReadOnly Property LatestReportLocal As String
        Get
            If ICS209ReportDateTime = DateTime.MinValue Then Return ""
            ' Feeds the detail form's Latest report row, which substitutes "none filed" for the
            ' empty result.
            Return functions.FormatLocalDateTime(ICS209ReportDateTime.ToLocalTime(), False)
        End Get
    End Property

    Public ReadOnly Property DiscoveredLocal As String
        Get
            If FireDiscoveryDateTime = DateTime.MinValue Then Return ""
            ' An empty result makes the detail form skip its Discovered row for a perimeter.
            Return functions.FormatLocalDateTime(FireDiscoveryDateTime.ToLocalTime(), False)
        End Get
    End Property

    Public ReadOnly Property DisplayLabel As String
        Get
            ' The name wins over the category tag. For example, an unnamed RX perimeter of 250
            ' acres reads "PRESC BURN 250ac", and a named one reads "Oak 250ac".
            Dim zLabel As String = If(String.IsNullOrEmpty(IncidentName),
                                     FireStyle.ForCategory(IncidentTypeCategory).ShortLabel,
                                     IncidentName)
            Dim acres As Double = BestAcres
            If acres > 0.0 Then
                zLabel &= " " & String.Format("{0:N0}ac", acres)
            End If
            Return zLabel
        End Get
    End Property

    Public ReadOnly Property Summary As String
        Get
            Dim sb As New System.Text.StringBuilder
            ' Builds a multi-line text block in a fixed order. The padded captions line up the
            ' colons, and optional lines appear only when their values are non-empty.
            sb.AppendLine(TypeName & " — " & If(String.IsNullOrEmpty(IncidentName), "(unnamed)", IncidentName))
            sb.AppendLine("Size      : " & AcresDisplay)
            sb.AppendLine("Status    : " & ContainmentDisplay)
            If Not String.IsNullOrEmpty(MapMethod) Then sb.AppendLine("Mapped    : " & MapMethod)
            If Not String.IsNullOrEmpty(ManagementOrg) Then sb.AppendLine("Managed by: " & ManagementOrg)
            If Not String.IsNullOrEmpty(UpdatedLocal) Then sb.AppendLine("Updated   : " & UpdatedLocal)
            If Not String.IsNullOrEmpty(IrwinId) Then sb.AppendLine("IRWIN ID  : " & IrwinId)
            ' TrimEnd drops the line break AppendLine left after the last line.
            Return sb.ToString().TrimEnd()
        End Get
    End Property

End Class

End Namespace
