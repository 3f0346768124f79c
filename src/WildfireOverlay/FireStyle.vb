' Maps an incident type category code to the colours and labels used to draw and describe a fire.
' Fill colours use alpha 110, so polygons stay translucent over the map, and border colours use
' alpha 200. ForCategory and ContainedStyle build a new FireStyle on each call rather than sharing
' instances. ContainedStyle is separate from the category lookup and differs from the grey
' fallback only in its darker-grey border (90 rather than 80) and in its labels.
Imports System.Drawing

Namespace WildfireOverlay

    ''' <summary>
    ''' Display style for a wildfire based on its IncidentTypeCategory.
    ''' </summary>
    Public Class FireStyle
        Public ReadOnly Property FillColor As Color
        Public ReadOnly Property BorderColor As Color
        Public ReadOnly Property ShortLabel As String    ' all-caps label for map text
        Public ReadOnly Property TypeName As String    ' full display name for detail popup

        Public Sub New(fill As Color,
                       border As Color,
                       shortLbl As String,
                       typeName As String)
            FillColor = fill
            BorderColor = border
            ShortLabel = shortLbl
            ' Assigning the auto-property's backing field is equivalent to setting the read-only
            ' TypeName.
            _TypeName = typeName
        End Sub

        ' --- Styles -----------------------------------------------------------

        Public Shared ReadOnly Property ContainedStyle As FireStyle
            Get
                Return New FireStyle(
                    Color.FromArgb(110, 128, 128, 128),
                    Color.FromArgb(200, 90, 90, 90),
                    "CONTAINED",
                    "Contained Fire"
                )
            End Get
        End Property

        ' --- Lookup -----------------------------------------------------------

        ''' <summary>
        ''' Returns the style appropriate for the given IncidentTypeCategory.
        ''' Unknown categories fall back to a neutral grey style.
        ''' </summary>
        Public Shared Function ForCategory(category As String) As FireStyle
            ' A null category becomes an empty string, then the value is uppercased and trimmed,
            ' so " wf " matches WF.
            Select Case (If(category, "")).ToUpperInvariant().Trim()
                Case "WF"
                    Return New FireStyle(
                        Color.FromArgb(110, 255, 0, 0),
                        Color.FromArgb(200, 180, 0, 0),
                        "WILDFIRE",
                        "Wildfire")
                Case "RX"
                    Return New FireStyle(
                        Color.FromArgb(110, 255, 170, 0),
                        Color.FromArgb(200, 180, 120, 0),
                        "PRESC BURN",
                        "Prescribed Fire")
                Case "CX"
                    Return New FireStyle(
                        Color.FromArgb(110, 169, 0, 230),
                        Color.FromArgb(200, 110, 0, 160),
                        "COMPLEX",
                        "Incident Complex")
                ' Empty, null and unrecognised codes all end here and get the grey "FIRE" /
                ' "Wildland Fire" style.
                Case Else
                    ' Unknown type — neutral grey
                    Return New FireStyle(
                        Color.FromArgb(110, 128, 128, 128),
                        Color.FromArgb(200, 80, 80, 80),
                        "FIRE",
                        "Wildland Fire")
            End Select
        End Function

    End Class
End Namespace
