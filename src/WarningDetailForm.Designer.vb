Partial Friend Class WarningDetailForm
    Inherits Form

    Private ReadOnly _fntTitle As New Font("Segoe UI", 10.0F, FontStyle.Bold)
    Private ReadOnly _fntSubtitle As New Font("Segoe UI", 7.5F, FontStyle.Regular)
    Private ReadOnly _fntIcon As New Font("Segoe UI Emoji", 22.0F, FontStyle.Regular)
    Private ReadOnly _fntClose As New Font("Segoe UI", 13.0F, FontStyle.Regular)
    Private ReadOnly _fntRowLabel As New Font("Segoe UI", 8.5F, FontStyle.Regular)
    Private ReadOnly _fntRowValue As New Font("Segoe UI", 8.5F, FontStyle.Bold)
    Private ReadOnly _fntButton As New Font("Segoe UI", 8.5F, FontStyle.Regular)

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
