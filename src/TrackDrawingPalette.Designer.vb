Imports System.Windows.Forms

Partial Class TrackDrawingPalette
    Inherits Form

    ' ══════════════════════════════════════════════════════════════
    ' Dispose managed resources
    ' ══════════════════════════════════════════════════════════════
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _fnt.Dispose()
            _fntTitle.Dispose()
            _colorDialog.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' ══════════════════════════════════════════════════════════════
    ' Child controls
    ' ══════════════════════════════════════════════════════════════
    Private _colorSwatch As Panel
    Private _widthSpinner As NumericUpDown
    Private _opacitySpinner As NumericUpDown

End Class
