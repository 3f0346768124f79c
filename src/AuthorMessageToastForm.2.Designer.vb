Partial Class AuthorMessageToastForm

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _dismissTimer.Dispose()
            _headerFont.Dispose()
            _bodyFont.Dispose()
            _dismissFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
