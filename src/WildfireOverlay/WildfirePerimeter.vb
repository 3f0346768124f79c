' Holds one fire perimeter's attributes and its polygon points, and derives the display strings
' used by map labels, hit summaries and the detail popup. Type names and short labels always come
' from FireStyle.ForCategory, so the category code is looked up afresh on each read. Size text
' goes through BestAcres, and unknown size or containment turns into fixed "unknown" phrases
' rather than empty strings. UpdatedLocal is the exception: it returns an empty string when no
' date is set, and callers use that to skip its row.
Imports GMap.NET
Imports System.Text

Namespace WildfireOverlay

    ''' <summary>
    ''' A fire perimeter polygon.
    ''' Carries the same style-lookup helpers as WildfireIncident via the shared
    ''' FireStyle class so all display logic is in one place.
    ''' </summary>
    Public Class WildfirePerimeter

        Public Property IncidentName As String = ""
        Public Property IncidentTypeCategory As String = ""   ' WF / RX / CX
        Public Property GISAcres As Double = 0
        Public Property AutoCalcAcres As Double = 0
        Public Property PercentContained As Double = -1  ' -1 = unknown
        Public Property MapMethod As String = ""
        Public Property DateCurrent As DateTime = DateTime.MinValue
        Public Property PolygonDateTime As DateTime = DateTime.MinValue
        Public Property ICS209ReportDateTime As DateTime = DateTime.MinValue
        Public Property IrwinId As String = ""
        Public Property ManagementOrg As String = ""
        ''' <summary>
        ''' The polygon starts as an empty list, so reading it before any points are added gives
        ''' zero points rather than Nothing.
        ''' </summary>
        Public Property Polygon As New List(Of PointLatLng)

        ' IncidentTypeCategory is the short 2-char code (WF/RX/CX);
        ' TypeName is its FireStyle display name.
        Public ReadOnly Property TypeName As String
            Get
                Return FireStyle.ForCategory(IncidentTypeCategory).TypeName
            End Get
        End Property

        ''' <summary>
        ''' BestAcres prefers AutoCalcAcres when it is positive and otherwise uses GISAcres. For
        ''' example, AutoCalc 0 with GIS 1234.6 gives 1234.6, which AcresDisplay formats as "1,235
        ''' acres" under an English culture.
        ''' </summary>
        Public ReadOnly Property BestAcres As Double
            Get
                Return If(AutoCalcAcres > 0, AutoCalcAcres, GISAcres)
            End Get
        End Property

        Public ReadOnly Property AcresDisplay As String
            Get
                Dim acres = BestAcres
                ' Zero or negative acres give "size unknown" instead of "0 acres".
                Return If(acres <= 0, "size unknown", $"{acres:N0} acres")
            End Get
        End Property

        Public ReadOnly Property ContainmentDisplay As String
            Get
                ' Any negative value, including the default -1, reads as unknown, while 0 shows as
                ' "0% contained".
                Return If(PercentContained < 0, "containment unknown", $"{PercentContained:N0}% contained")
            End Get
        End Property

        Public ReadOnly Property UpdatedLocal As String
            Get
                ' An empty string here tells the detail form and Summary to leave out their date
                ' rows.
                Return If(DateCurrent <> DateTime.MinValue,
                    functions.FormatLocalDateTime(DateCurrent.ToLocalTime(), False), "")
            End Get
        End Property

        ' One-line label for the map overlay
        Public ReadOnly Property DisplayLabel As String
            Get
                ' Unlike the name in the detail popup title, the name keeps its own casing here.
                ' With no name the FireStyle short label is used, so an unnamed WF of 0 acres
                ' reads just "WILDFIRE".
                Dim label = If(String.IsNullOrEmpty(IncidentName),
                    FireStyle.ForCategory(IncidentTypeCategory).ShortLabel,
                    IncidentName)
                Dim acres = BestAcres
                If acres > 0 Then label &= $" {acres:N0}ac"
                Return label
            End Get
        End Property

        Public ReadOnly Property Summary As String
            Get
                Dim sb As New StringBuilder()
                ' Every optional line is skipped when its source is empty, and TrimEnd drops the
                ' trailing newline left by the last AppendLine.
                sb.AppendLine($"{TypeName} — {If(String.IsNullOrEmpty(IncidentName), "(unnamed)", IncidentName)}")
                sb.AppendLine($"Size      : {AcresDisplay}")
                sb.AppendLine($"Status    : {ContainmentDisplay}")
                If Not String.IsNullOrEmpty(MapMethod) Then sb.AppendLine($"Mapped    : {MapMethod}")
                If Not String.IsNullOrEmpty(ManagementOrg) Then sb.AppendLine($"Managed by: {ManagementOrg}")
                If Not String.IsNullOrEmpty(UpdatedLocal) Then sb.AppendLine($"Updated   : {UpdatedLocal}")
                If Not String.IsNullOrEmpty(IrwinId) Then sb.AppendLine($"IRWIN ID  : {IrwinId}")
                Return sb.ToString().TrimEnd()
            End Get
        End Property

    End Class
End Namespace
