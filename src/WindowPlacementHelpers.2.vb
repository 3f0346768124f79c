Imports System.Drawing

Friend Module WindowPlacementHelpers

    ' Sentinel for "no location saved."
    Friend ReadOnly NotSavedLocation As New Point(-32768, -32768)

    ' ── Off-screen detection ───────────────────────────────────────────
    ' A grab point near the top centre of the title bar must lie inside
    ' the working area of at least one screen — otherwise the title bar
    ' would be unreachable and the user couldn't drag the form back.
    Friend Function IsTitleBarOnScreen(bounds As Rectangle) As Boolean
        ' The point is horizontally centred and 10 px below the top edge. Example: bounds (100,
        ' 50, 800×600) gives (500, 60).
        Dim grabPoint As New Point(bounds.Left + bounds.Width \ 2, bounds.Top + 10)
        Return Screen.AllScreens.Any(Function(s) s.WorkingArea.Contains(grabPoint))
    End Function

    ' ── Per-form window placement restore ──────────────────────────────
    ' Apply the saved Size + Location. Returns True when applied;
    ' False when nothing was saved or the off-screen guard rejected the rect.
    Friend Function TryRestoreWindowPlacement(form As Form, savedLocation As Point, Optional savedSize As Size = Nothing) As Boolean
        Try
            ' The sentinel is compared by value, so a form saved at exactly (-32768, -32768)
            ' counts as unsaved.
            If savedLocation = NotSavedLocation Then Return False
            Dim sz As Size = form.Size
            ' An empty or too-small saved size, including the 0×0 default, keeps the form's
            ' current size.
            If savedSize.Width >= form.MinimumSize.Width AndAlso
               savedSize.Height >= form.MinimumSize.Height AndAlso
               Not savedSize.IsEmpty Then
                sz = savedSize
            End If
            If Not IsTitleBarOnScreen(New Rectangle(savedLocation, sz)) Then Return False
            ' Without Manual, Windows Forms picks its own position when the form is shown and
            ' ignores Location.
            form.StartPosition = FormStartPosition.Manual
            form.Size = sz
            form.Location = savedLocation
            Return True
        Catch ex As Exception
            ' Any failure leaves the form's default placement in effect.
            Log("TryRestoreWindowPlacement (" & form.Name & "): " & ex.Message)
            Return False
        End Try
    End Function

End Module
