''' <summary>
''' Asks for the colour, width and opacity of imported tracks that carry no style of their own.
''' It opens on the default track style (mapGPXTrackColor/Width/Opacity); SaveAsDefault asks the
''' caller to store the choice as that default.
''' </summary>
Public Class TrackStyleDialog

    Public ReadOnly Property ChosenColor As Color
        Get
            Return ColorButton.BackColor
        End Get
    End Property

    Public ReadOnly Property ChosenWidth As Single
        Get
            Return CSng(WidthUpDown.Value)
        End Get
    End Property

    ''' <summary>Opacity in percent, 0 to 100.</summary>
    Public ReadOnly Property ChosenOpacity As Integer
        Get
            Return CInt(OpacityUpDown.Value)
        End Get
    End Property

    Public ReadOnly Property SaveAsDefault As Boolean
        Get
            Return SaveDefaultCheckBox.Checked
        End Get
    End Property

    Private Sub TrackStyleDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The colour is kept opaque; the opacity is chosen apart from it.
        ColorButton.BackColor = Color.FromArgb(255, My.Settings.mapGPXTrackColor)
        WidthUpDown.Value = Math.Min(WidthUpDown.Maximum, Math.Max(WidthUpDown.Minimum, CDec(My.Settings.mapGPXTrackWidth)))
        OpacityUpDown.Value = Math.Min(100, Math.Max(0, My.Settings.mapGPXTrackOpacity))
    End Sub

    Private Sub ColorButton_Click(sender As Object, e As EventArgs) Handles ColorButton.Click
        Using dialog As New ColorDialog()
            dialog.Color = ColorButton.BackColor
            dialog.FullOpen = True
            If dialog.ShowDialog(Me) = DialogResult.OK Then ColorButton.BackColor = Color.FromArgb(255, dialog.Color)
        End Using
    End Sub
End Class
