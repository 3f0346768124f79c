Imports GMap.NET

Namespace WildfireOverlay

    ' =============================================================================
    ' WildfireOverlay.vb
    '
    ' Data types for the "Warnings" wildfire overlay:
    '
    '   - WildfireIncident        (the fact record)
    '   - FireHitResult           (result of a map-click containment query)
    ' =============================================================================

    ''' <summary>
    ''' Fact type for a wildfire event. Holds the incident metadata —
    ''' everything that isn't polygon geometry.
    ''' </summary>
    Public Class WildfireIncident

        ''' <summary>
        ''' An empty IncidentName makes DisplayLabel fall back to the category's short label and
        ''' makes Summary print "(unnamed)".
        ''' </summary>
        Public Property IncidentName As String = ""
        Public Property IncidentTypeCategory As String = ""
        ''' <summary>
        ''' A size of zero or less is treated as unknown, so DisplayLabel and Summary leave the size
        ''' out.
        ''' </summary>
        Public Property IncidentSize As Double = 0.0          ' acres
        ''' <summary>
        ''' Any negative value means containment is unknown, because Summary only prints the
        ''' Contained line when the value is zero or more.
        ''' </summary>
        Public Property PercentContained As Double = -1.0
        ''' <summary>
        ''' MinValue means no discovery time is known, and DiscoveredLocal then returns "unknown".
        ''' </summary>
        Public Property FireDiscoveryDateTime As DateTime = DateTime.MinValue
        ''' <summary>
        ''' MinValue means no report time is known, and LatestReportLocal then returns an empty
        ''' string.
        ''' </summary>
        Public Property ICS209ReportDateTime As DateTime = DateTime.MinValue   ' UTC
        Public Property IrwinID As String = ""
        Public Property POOState As String = ""
        Public Property POOCounty As String = ""
        Public Property DispatchCenterID As String = ""
        Public Property ShortDescription As String = ""

        Public Property Location As PointLatLng

        Public ReadOnly Property TypeName As String
            Get
                ' Each read looks up the category again through FireStyle.ForCategory, so the type
                ' name always follows the current IncidentTypeCategory.
                Return FireStyle.ForCategory(IncidentTypeCategory).TypeName
            End Get
        End Property

        Public ReadOnly Property DisplayLabel As String
            Get
                ' A named fire is shown upper-cased with its acreage rounded, so "Oak" at 12400
                ' acres becomes "OAK 12,400ac" under an en-US culture.
                Dim s As String = If(String.IsNullOrEmpty(IncidentName),
                                     FireStyle.ForCategory(IncidentTypeCategory).ShortLabel,
                                     IncidentName.ToUpperInvariant())
                If IncidentSize > 0 Then s &= " " & String.Format("{0:N0}ac", IncidentSize)
                Return s
            End Get
        End Property

        Public ReadOnly Property LatestReportLocal As String
            Get
                If ICS209ReportDateTime = DateTime.MinValue Then Return ""
                Return FormatLocalDateTime(ICS209ReportDateTime.ToLocalTime, False)
            End Get
        End Property

        Public ReadOnly Property DiscoveredLocal As String
            Get
                If FireDiscoveryDateTime = DateTime.MinValue Then Return "unknown"
                Return FormatLocalDateTime(FireDiscoveryDateTime.ToLocalTime, False)
            End Get
        End Property

        Public ReadOnly Property Summary As String
            Get
                Dim sb As New Text.StringBuilder
                ' Lines are written in a fixed order, and each optional line is skipped when its
                ' field is empty or holds its unknown value.
                sb.AppendLine(If(String.IsNullOrEmpty(IncidentName), "(unnamed)", IncidentName))
                sb.AppendLine("Type:      " & TypeName)
                If IncidentSize > 0 Then sb.AppendLine("Size:      " & IncidentSize.ToString("N0") & " acres")
                If PercentContained >= 0 Then sb.AppendLine("Contained: " & PercentContained.ToString("N0") & "%")
                ' A county given without a state produces no location line at all.
                If Not String.IsNullOrEmpty(POOCounty) AndAlso Not String.IsNullOrEmpty(POOState) Then
                    sb.AppendLine("Location:  " & POOCounty & ", " & POOState)
                ElseIf Not String.IsNullOrEmpty(POOState) Then
                    sb.AppendLine("State:     " & POOState)
                End If
                If Not String.IsNullOrEmpty(DispatchCenterID) Then sb.AppendLine("Dispatch:  " & DispatchCenterID)
                ' The Discovered line is always written, even when the time is unknown.
                sb.AppendLine("Discovered:" & DiscoveredLocal)
                If Not String.IsNullOrEmpty(ShortDescription) Then sb.AppendLine(ShortDescription)
                ' TrimEnd removes the newline left by the last AppendLine.
                Return sb.ToString.TrimEnd
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result of a point-in-fire query on the map.
    ''' </summary>
    Public Class FireHitResult
        ''' <summary>
        ''' The list is created with the object and its reference cannot be replaced, so callers
        ''' fill it by adding to it.
        ''' </summary>
        Public ReadOnly Property Fires As New List(Of WildfirePerimeter)

        Public ReadOnly Property IsInFire As Boolean
            Get
                Return Fires.Count > 0
            End Get
        End Property

        Public ReadOnly Property Summary As String
            Get
                If Not IsInFire Then Return ""

                Dim sb As New Text.StringBuilder
                For Each f As WildfirePerimeter In Fires
                    ' A newline is added before every entry except the first, so the text has no
                    ' trailing line break.
                    If sb.Length > 0 Then sb.AppendLine()
                    sb.Append(f.TypeName & " — " & If(String.IsNullOrEmpty(f.IncidentName), "(unnamed)", f.IncidentName))
                    sb.Append("  " & f.AcresDisplay)
                    sb.Append("  " & f.ContainmentDisplay)
                Next
                Return sb.ToString
            End Get
        End Property

    End Class

End Namespace
