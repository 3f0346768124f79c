' Holds the perimeters found at a queried point. IsInFire is true once any perimeter has been
' added, and Summary joins one line per fire: type, name, acres and containment. A line break goes
' before every fire except the first, so there is no trailing newline, and the result is an empty
' string when nothing was hit.
Namespace WildfireOverlay

    ''' <summary>
    ''' Result of a point query against fire perimeter polygons.
    ''' Fires always contains WildfirePerimeter objects.
    ''' </summary>
    Public Class FireHitResult

        Public ReadOnly Property Fires As New List(Of WildfirePerimeter)

        Public ReadOnly Property IsInFire As Boolean
            Get
                Return Fires.Count > 0
            End Get
        End Property

        Public ReadOnly Property Summary As String
            Get
                If Not IsInFire Then Return ""
                Dim sb As New System.Text.StringBuilder()
                For Each f In Fires
                    If sb.Length > 0 Then sb.AppendLine()
                    sb.Append($"{f.TypeName} — {If(String.IsNullOrEmpty(f.IncidentName), "(unnamed)", f.IncidentName)}")
                    sb.Append($"  {f.AcresDisplay}")
                    sb.Append($"  {f.ContainmentDisplay}")
                Next
                Return sb.ToString()
            End Get
        End Property

    End Class
End Namespace
