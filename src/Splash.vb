''' <summary>
''' Splash window shown while Main starts up (MapControl1_Load). Each startup stage calls BumpBar,
''' which moves the progress bar one step; its Maximum matches the number of stages.
''' </summary>
Public Class Splash

    ''' <summary>
    ''' Moves the progress bar one step and shows the stage now starting. The UI thread is busy
    ''' with the startup between calls, so the window is repainted here at once.
    ''' </summary>
    Public Sub BumpBar(stepText As String)
        If StartupProgressBar.Value < StartupProgressBar.Maximum Then StartupProgressBar.Value += 1
        StepLabel.Text = stepText
        Refresh()
        ' Mono's Refresh paints only the form at once, not its labels, so each child is refreshed too.
        For Each child As Control In Controls
            child.Refresh()
        Next
    End Sub

End Class
