Imports System.Windows.Forms

Partial Class MessageToastForm
    Inherits Form

    ' ── Cleanup ───────────────────────────────────────────────────────────────

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _dismissTimer.Dispose()
            _headerFont.Dispose()
            _bodyFont.Dispose()
            _dismissFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' ── Timer & child controls ────────────────────────────────────────────────
    Private ReadOnly _dismissTimer As New Timer() With {.Interval = 6000}
    Private ReadOnly _lblHeader As Label
    Private ReadOnly _lblBody As Label
    Private ReadOnly _btnDismiss As Button

End Class
