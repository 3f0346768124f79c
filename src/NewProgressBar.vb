Public Class NewProgressBar
    Inherits ProgressBar

    Public Sub New()
        SetStyle(ControlStyles.UserPaint, True)
    End Sub
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim rec As Rectangle = Me.ClientRectangle

        ' The filled width follows the Value/Maximum ratio of the control width, minus the 2 px
        ' margin on each side. For example, 200 × 50/100 − 4 = 96.
        rec.Width = CInt(Fix(rec.Width * (CDbl(Value) / Maximum))) - 4
        If ProgressBarRenderer.IsSupported Then ProgressBarRenderer.DrawHorizontalBar(e.Graphics, Me.ClientRectangle)
        rec.Height = rec.Height - 4
        ' The dark fill is drawn over the themed track, inset 2 px from the top-left.
        e.Graphics.FillRectangle(Brushes.DarkBlue, 2, 2, rec.Width, rec.Height)
    End Sub

End Class
