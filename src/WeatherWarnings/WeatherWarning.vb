' Holds one weather warning's VTEC fields, threat tags and polygon, and derives display text by
' looking up VtecCode through WarningStyle.ForVtec. WarningHitResult gathers the warnings that
' apply and joins each one's event name and local expiry into a multi-line summary.
Imports GMap.NET

Namespace WeatherWarnings
Public Class WeatherWarning
    Public Property VtecCode As String = ""
    Public Property Phenomena As String = ""
    Public Property Significance As String = ""
    Public Property Wfo As String = ""
    Public Property EventId As String = ""
    Public Property IssueUtc As DateTime = Nothing
    ''' <summary>
    ''' Nothing here is DateTime.MinValue; ExpiresLocal and DisplayLabel treat that value as no
    ''' expiry and leave out the time.
    ''' </summary>
    Public Property ExpireUtc As DateTime = Nothing
    Public Property Status As String = ""
    Public Property WindTag As String = ""
    Public Property HailTag As String = ""
    Public Property TornadoTag As String = ""
    Public Property DamageTag As String = ""
    Public Property WaterspoutTag As String = ""
    Public Property WindThreat As String = ""
    Public Property HailThreat As String = ""
    Public Property Href As String = ""
    Public Property Polygon As List(Of PointLatLng) = New List(Of PointLatLng)()

    Public ReadOnly Property EventName As String
        Get
            Return WarningStyle.ForVtec(VtecCode).EventName
        End Get
    End Property

    Public ReadOnly Property ExpiresLocal As String
        Get
            If ExpireUtc = Nothing Then Return ""
            ' Converts to the machine's zone and keeps only the 24-hour time, so 21:30 UTC at
            ' UTC-5 gives 16:30 and the date is lost.
            Return ExpireUtc.ToLocalTime().ToString("HH:mm")
        End Get
    End Property

    Public ReadOnly Property DisplayLabel As String
        Get
            Dim label = WarningStyle.ForVtec(VtecCode).ShortLabel
            If ExpireUtc <> Nothing Then label &= " until " & ExpiresLocal
            Return label
        End Get
    End Property

    Public ReadOnly Property WindTagWithUnit As String
        Get
            If String.IsNullOrEmpty(WindTag) Then Return ""

            ' A null Phenomena becomes empty and the code is upper-cased, so "ma" still matches
            ' the knot list.
            Dim ph = If(Phenomena, "").ToUpperInvariant()
            ' Marine / spout / wind-shift products use knots
            If ph = "MA" OrElse ph = "SC" OrElse ph = "GL" OrElse ph = "SR" _
               OrElse ph = "HF" OrElse ph = "SE" OrElse ph = "SI" OrElse ph = "SW" _
               OrElse ph = "RB" OrElse ph = "MF" OrElse ph = "MH" OrElse ph = "MS" Then
                Return WindTag & " kts"
            End If
            ' Every code outside the list, including an empty one, falls through to mph.
            Return WindTag & " mph"
        End Get
    End Property
End Class

Public Class WarningHitResult
    ''' <summary>
    ''' Only the list reference is read-only; callers fill it with Add.
    ''' </summary>
    Public ReadOnly Property Warnings As New List(Of WeatherWarning)
    Public ReadOnly Property IsInWarning As Boolean
        Get
            Return Warnings.Count > 0
        End Get
    End Property

    ' One line per warning
    Public ReadOnly Property Summary As String
        Get
            If Not IsInWarning Then Return ""
            Dim lines As New Text.StringBuilder()
            For Each w In Warnings
                ' A break goes before every warning but the first, so the summary has no trailing
                ' newline.
                If lines.Length > 0 Then lines.AppendLine()
                lines.Append(w.EventName)
                If Not String.IsNullOrEmpty(w.ExpiresLocal) Then lines.Append(" until ").Append(w.ExpiresLocal)
            Next
            Return lines.ToString()
        End Get
    End Property
End Class
End Namespace
