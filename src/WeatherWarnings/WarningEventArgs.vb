' Defines four event argument types, each wrapping the value passed to its constructor: a clicked
' warning, a refresh time with its warning list, a source exception, or a status message. Each
' stores its argument as given, with no checks, and exposes it only through a read-only property,
' so a null argument comes back as null.
Namespace WeatherWarnings
    Public Class WarningClickedEventArgs
        Inherits EventArgs
        Private _Warning As WeatherWarning

        Public ReadOnly Property Warning As WeatherWarning
            Get
                Return _Warning
            End Get
        End Property

        Public Sub New(w As WeatherWarning)
            Me._Warning = w
        End Sub
    End Class

    'Warnings Refreshed Arguments
    Public Class WarningRefreshEventArgs
        Inherits EventArgs
        Private _RefreshTimeUtc As System.DateTime
        ''' <summary>
        ''' The list is held by reference, so Warnings returns the same list the caller passed in,
        ''' and later changes to that list are visible to handlers.
        ''' </summary>
        Private _Warnings As List(Of WeatherWarning)

        Public ReadOnly Property RefreshTimeUtc As DateTime
            Get
                Return _RefreshTimeUtc
            End Get
        End Property

        Public ReadOnly Property Warnings As List(Of WeatherWarning)
            Get
                Return _Warnings
            End Get
        End Property

        Public Sub New(t As DateTime, w As List(Of WeatherWarning))
            ' The time is stored as given, without converting it to UTC.
            Me._RefreshTimeUtc = t
            Me._Warnings = w
        End Sub

    End Class

    Public Class WarningErrorEventArgs
        Inherits EventArgs
        Private _SourceException As Exception

        Public ReadOnly Property SourceException As Exception
            Get
                Return _SourceException
            End Get
        End Property

        Public Sub New(ex As Exception)
            Me._SourceException = ex
        End Sub
    End Class
    Public Class WarningStatusEventArgs
        Inherits EventArgs
        Private _StatusMessage As String

        Public ReadOnly Property StatusMessage As String
            Get
                Return _StatusMessage
            End Get
        End Property

        Public Sub New(msg As String)
            Me._StatusMessage = msg
        End Sub
    End Class
End Namespace
