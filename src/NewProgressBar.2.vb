Public Class NewProgressBar
    Inherits ProgressBar

    Public Sub New()
        SetStyle(ControlStyles.UserPaint, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim rec As Rectangle = Me.ClientRectangle

        ' Fill width is Value/Maximum of the control width, minus 4: width 200 at 50 of 100 gives 96.
        rec.Width = CInt(Fix(rec.Width * (Value / Maximum))) - 4
        If ProgressBarRenderer.IsSupported Then
            ProgressBarRenderer.DrawHorizontalBar(e.Graphics, Me.ClientRectangle)
        End If
        rec.Height = rec.Height - 4
        e.Graphics.FillRectangle(Brushes.DarkBlue, 2, 2, rec.Width, rec.Height)

    End Sub

End Class
