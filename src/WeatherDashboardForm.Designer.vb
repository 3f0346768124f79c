Partial Class WeatherDashboardForm
    Inherits Form

    Private ReadOnly _canvas As New WeatherDashboardCanvas
    Private ReadOnly _titleLabel As New Label
    Private ReadOnly _statusLabel As New Label
    Private ReadOnly _clearButton As New Button

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing Then
                _refreshTimer.Dispose()
                _titleFont.Dispose()
                _textFont.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
