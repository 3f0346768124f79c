Partial Friend Class AuthorMessageToastForm
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _dismissTimer.Dispose()
            _headerFont.Dispose()
            _bodyFont.Dispose()
            _dismissFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly _lblHeader As Label
    Private ReadOnly _lblBody As Label
    Private ReadOnly _btnDismiss As Button
End Class
