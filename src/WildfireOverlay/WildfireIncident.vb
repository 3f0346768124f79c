Imports GMap.NET
Imports System.Text

Namespace WildfireOverlay

    ''' <summary>
    ''' A wildfire point incident.
    '''
    ''' Display logic (colour, short label, type name) is delegated to FireStyle
    ''' so a single change in FireStyle.vb affects every rendering path.
    ''' </summary>
    Public Class WildfireIncident

        Public Property IncidentName As String = ""
        Public Property IncidentTypeCategory As String = ""   ' WF / RX / CX
        Public Property IncidentSize As Double = 0                 ' acres
        Public Property PercentContained As Double = -1        ' -1 = unknown
        Public Property FireDiscoveryDateTime As DateTime = DateTime.MinValue
        Public Property IrwinID As String = ""
        Public Property POOState As String = ""
        Public Property POOCounty As String = ""
        Public Property DispatchCenterID As String = ""
        Public Property ShortDescription As String = ""
        Public Property Location As PointLatLng

        ' TypeName mirrors FireStyle.TypeName so callers using IncidentTypeCategory
        ' get a display name without needing to call FireStyle explicitly.
        Public ReadOnly Property TypeName As String
            Get
                ' Unknown or empty categories give "Wildland Fire".
                Return FireStyle.ForCategory(IncidentTypeCategory).TypeName
            End Get
        End Property

        ' One-line label for the map overlay, e.g. "SURPRISE SC FIRE 135ac"
        Public ReadOnly Property DisplayLabel As String
            Get
                ' Names are uppercased for the map. An unnamed incident falls back to the category
                ' label, e.g. "PRESC BURN 40ac".
                Dim lbl As String = If(String.IsNullOrEmpty(IncidentName),
                    FireStyle.ForCategory(IncidentTypeCategory).ShortLabel,
                    IncidentName.ToUpperInvariant())
                If IncidentSize > 0 Then lbl &= $" {IncidentSize:N0}ac"
                Return lbl
            End Get
        End Property

        Public ReadOnly Property DiscoveredLocal As String
            Get
                ' Returns "unknown" rather than empty, because the detail form always adds a
                ' Discovered row.
                Return If(FireDiscoveryDateTime = DateTime.MinValue, "unknown",
                    functions.FormatLocalDateTime(FireDiscoveryDateTime.ToLocalTime(), False))
            End Get
        End Property

        Public ReadOnly Property Summary As String
            Get
                Dim sb As New StringBuilder()
                sb.AppendLine(If(String.IsNullOrEmpty(IncidentName), "(unnamed)", IncidentName))
                sb.AppendLine($"Type:      {TypeName}")
                If IncidentSize > 0 Then sb.AppendLine($"Size:      {IncidentSize:N0} acres")
                ' Only negative values are hidden, so 0% is still listed.
                If PercentContained >= 0 Then sb.AppendLine($"Contained: {PercentContained:N0}%")
                ' A county appears only together with a state. State alone gets its own line.
                If Not String.IsNullOrEmpty(POOCounty) AndAlso Not String.IsNullOrEmpty(POOState) Then
                    sb.AppendLine($"Location:  {POOCounty}, {POOState}")
                ElseIf Not String.IsNullOrEmpty(POOState) Then
                    sb.AppendLine($"State:     {POOState}")
                End If
                If Not String.IsNullOrEmpty(DispatchCenterID) Then sb.AppendLine($"Dispatch:  {DispatchCenterID}")
                sb.AppendLine($"Discovered:{DiscoveredLocal}")
                If Not String.IsNullOrEmpty(ShortDescription) Then sb.AppendLine(ShortDescription)
                ' TrimEnd removes the trailing newline from the last line appended.
                Return sb.ToString().TrimEnd()
            End Get
        End Property

    End Class
End Namespace
