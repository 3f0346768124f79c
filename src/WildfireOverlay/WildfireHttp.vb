Namespace WildfireOverlay

    ''' <summary>
    ''' Event-argument classes for the wildfire overlay: a label click resolved to a perimeter or an
    ''' incident, a refresh carrying its time and result lists, an error wrapping its exception, and
    ''' a status text. Each class stores what its constructor receives in read-only auto-properties.
    ''' The click arguments also expose name and summary properties that prefer the perimeter, fall
    ''' back to the incident, and return an empty string when neither is set.
    ''' </summary>
    Public Class FireLabelClickEventArgs
        Inherits EventArgs
        ''' <summary>
        ''' The fire perimeter the clicked label belongs to, if any.
        ''' </summary>
        Public ReadOnly Property Perimeter As WildfirePerimeter
        ''' <summary>
        ''' The incident the clicked label belongs to, if any.
        ''' </summary>
        Public ReadOnly Property Incident As WildfireIncident

        Public ReadOnly Property IncidentName As String
            Get
                If Perimeter IsNot Nothing Then Return Perimeter.IncidentName
                If Incident IsNot Nothing Then Return Incident.IncidentName
                Return ""
            End Get
        End Property
        Public ReadOnly Property Summary As String
            Get
                If Perimeter IsNot Nothing Then Return Perimeter.Summary
                If Incident IsNot Nothing Then Return Incident.Summary
                Return ""
            End Get
        End Property

        Public Sub New(ByVal tagObject As Object)
            ' TryCast yields Nothing instead of throwing when the tag is Nothing or of another
            ' type. Such a tag leaves both properties empty, so the name and summary read as empty
            ' strings.
            _Perimeter = TryCast(tagObject, WildfirePerimeter)
            _Incident = TryCast(tagObject, WildfireIncident)
        End Sub
    End Class
    Public Class FireRefreshEventArgs
        Inherits EventArgs
        Public ReadOnly Property RefreshTimeUtc As DateTime
        Public ReadOnly Property Fires As List(Of WildfirePerimeter)
        Public ReadOnly Property Incidents As List(Of WildfireIncident)
        Public Sub New(ByVal t As DateTime, ByVal f As List(Of WildfirePerimeter), ByVal i As List(Of WildfireIncident))
            _RefreshTimeUtc = t
            _Fires = f
            _Incidents = i
        End Sub
    End Class
    Public Class FireErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Property SourceException As Exception
        Public Sub New(ByVal ex As Exception)
            _SourceException = ex
        End Sub
    End Class
    Public Class FireStatusEventArgs
        Inherits EventArgs
        Public ReadOnly Property StatusMessage As String
        Public Sub New(ByVal msg As String)
            _StatusMessage = msg
        End Sub
    End Class

End Namespace
