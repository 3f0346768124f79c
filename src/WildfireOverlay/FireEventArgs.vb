' Carries data for wildfire overlay events: a label click, a completed refresh, an error and a
' status message. The click arguments take an untyped tag object and test it as either a perimeter
' or an incident. Their name and summary come from whichever of the two matched, with the
' perimeter checked first. The refresh arguments carry the time and the perimeter and incident
' lists.
Namespace WildfireOverlay
Public Class FireLabelClickEventArgs
    Inherits EventArgs
    Public ReadOnly Property Perimeter As WildfirePerimeter
    Public ReadOnly Property Incident As WildfireIncident
    ''' <summary>
    ''' If the tag was neither a perimeter nor an incident, both are Nothing and an empty string is
    ''' returned instead of Nothing.
    ''' </summary>
    Public ReadOnly Property IncidentName As String
        Get
            If Perimeter IsNot Nothing Then
                Return Perimeter.IncidentName
            ElseIf Incident IsNot Nothing Then
                Return Incident.IncidentName
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property Summary As String
        Get
            If Perimeter IsNot Nothing Then
                Return Perimeter.Summary
            ElseIf Incident IsNot Nothing Then
                Return Incident.Summary
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' TryCast yields Nothing when the tag is not of the target type, so each property is set only
    ''' when the tag matches it.
    ''' </summary>
    Public Sub New(tagObject As Object)
        Perimeter = TryCast(tagObject, WildfirePerimeter)
        Incident = TryCast(tagObject, WildfireIncident)
    End Sub
End Class

Public Class FireRefreshEventArgs
    Inherits EventArgs
    Public ReadOnly Property RefreshTimeUtc As DateTime
    Public ReadOnly Property Fires As List(Of WildfirePerimeter)
    Public ReadOnly Property Incidents As List(Of WildfireIncident)
    ''' <summary>
    ''' The lists are stored by reference, so later changes the caller makes to them are visible to
    ''' handlers.
    ''' </summary>
    Public Sub New(t As DateTime, f As List(Of WildfirePerimeter), i As List(Of WildfireIncident))
        RefreshTimeUtc = t
        Fires = f
        Incidents = i
    End Sub
End Class

Public Class FireErrorEventArgs
    Inherits EventArgs
    Public ReadOnly Property SourceException As Exception
    Public Sub New(ex As Exception)
        SourceException = ex
    End Sub
End Class

Public Class FireStatusEventArgs
    Inherits EventArgs
    Public ReadOnly Property StatusMessage As String
    Public Sub New(msg As String)
        StatusMessage = msg
    End Sub
End Class
End Namespace
