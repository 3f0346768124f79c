''' <summary>
''' Reopens a form where it was last left, rejecting saved coordinates that no longer reach a
''' visible monitor. Callers pass the stored location, which is the shared sentinel for a window
''' that was never moved, and optionally a stored size. The restore routine checks the sentinel and
''' keeps the saved size only if it meets the form's minimum. It then tests the title-bar point
''' before switching the form to manual positioning.
''' </summary>
Module WindowPlacementHelpers
    ''' <summary>
    ''' Sentinel for "the user has never moved this window."
    ''' </summary>
    Friend ReadOnly NotSavedLocation As New Point(-32768, -32768)

    ''' <summary>
    ''' True if the top-middle of the title bar lies inside *any* active monitor's
    ''' working area. Using the top-middle means a window that is off-screen,
    ''' on a now-disconnected monitor, or positioned above the visible line will
    ''' fail this check and not be restored there.
    ''' </summary>
    Friend Function IsTitleBarOnScreen(ByVal bounds As Rectangle) As Boolean
        ' Example: bounds at (100, 50) sized 800 by 600 test the point (500, 60). Integer division
        ' keeps the X coordinate whole.
        Dim titleBarPoint As New Point(bounds.Left + bounds.Width \ 2, bounds.Top + 10)
        Return Screen.AllScreens.Any(Function(s) s.WorkingArea.Contains(titleBarPoint))
    End Function

    ''' <summary>
    ''' One-stop-shop for re-opening a window where the user last left it: sets
    ''' StartPosition = Manual and applies size + location only if the saved
    ''' location still has a live title bar somewhere on screen, and the size
    ''' is large enough to be usable.
    '''
    ''' Returns True when placement was applied; False leaves the form at its
    ''' designer defaults (centre on parent/screen).
    ''' </summary>
    Friend Function TryRestoreWindowPlacement(ByVal form As Form,
                                              ByVal savedLocation As Point,
                                              Optional ByVal savedSize As Size = Nothing) As Boolean
        Try
            If savedLocation = NotSavedLocation Then Return False

            Dim size As Size = form.Size
            ' An omitted size is 0 by 0, so it fails the empty test and keeps the form's current
            ' size. The screen check then runs on the size that will actually be applied.
            If savedSize.Width >= form.MinimumSize.Width AndAlso
               savedSize.Height >= form.MinimumSize.Height AndAlso
               Not savedSize.IsEmpty Then
                size = savedSize
            End If

            If Not IsTitleBarOnScreen(New Rectangle(savedLocation, size)) Then
                Return False
            End If

            ' Without Manual, the form is placed by its start-position rule when shown, and the
            ' assigned location is ignored.
            form.StartPosition = FormStartPosition.Manual
            form.Size = size
            form.Location = savedLocation
            Return True
        Catch ex As Exception
            ' Any failure is logged with the form's name and reported as False, so the caller
            ' keeps the default placement.
            Log("TryRestoreWindowPlacement (" & form.Name & "): " & ex.Message)
            Return False
        End Try
    End Function
End Module
