''' <summary>
''' Shared helpers that turn the user's saved area colours and opacity percentages into colours for
''' drawing on the map.
''' </summary>
Public NotInheritable Class AdsbAreaAppearance
    Private Sub New()
    End Sub

    Public Shared Function GetLineColor() As Color
        Return WithOpacity(My.Settings.adsbAreaLineColor, My.Settings.adsbAreaLineOpacity)
    End Function

    Public Shared Function GetFillColor() As Color
        Return WithOpacity(My.Settings.adsbAreaFillColor, My.Settings.adsbAreaFillOpacity)
    End Function

    Public Shared Function WithOpacity(ByVal baseColor As Color, ByVal opacityPercent As Integer) As Color
        ' The percentage is clamped to 0..100 and scaled to an alpha of 0..255, with CInt
        ' rounding. For example, 40 gives 102 and 100 gives 255. The setting colour's own alpha is
        ' ignored.
        Dim clampedOpacity As Integer = Math.Min(100, Math.Max(0, opacityPercent))
        Return Color.FromArgb(CInt(clampedOpacity * 2.55), baseColor.R, baseColor.G, baseColor.B)
    End Function
End Class
