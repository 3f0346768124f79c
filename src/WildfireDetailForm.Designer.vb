Partial Friend Class WildfireDetailForm
    Inherits Form

    ' ── Dispose fonts ────────────────────────────────────────────────────────────
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _fntTitle.Dispose()
            _fntSubtitle.Dispose()
            _fntIcon.Dispose()
            _fntClose.Dispose()
            _fntRowLabel.Dispose()
            _fntRowValue.Dispose()
            _fntButton.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
