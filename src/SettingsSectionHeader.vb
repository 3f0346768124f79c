''' <summary>
'''   A section heading drawn as a title between two divider lines, the
'''   right line stretching to the edge of the section. FitTo gives it the
'''   width the divided line needs.
''' </summary>
Friend NotInheritable Class SettingsSectionHeader
    Inherits TableLayoutPanel

    ''' <summary>
    ''' The height in pixels of each Fixed3D label, which is thin enough to draw as a line.
    ''' </summary>
    Private Const LineThickness As Integer = 3

    ' A Fixed3D label drawn this thin shows as an etched divider line.
    Private ReadOnly _leftLine As New Label()
    Private ReadOnly _rightLine As New Label()

    Friend Sub New(ByVal title As String)
        SuspendLayout()

        ' Column 0 holds the short left line, column 1 the title, and column 2 the right line.
        ColumnCount = 3
        RowCount = 1
        AutoSize = True
        Margin = New Padding(0, 0, 0, 4)
        ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ' The 100 percent column takes all the width the two auto-sized columns leave over, so the
        ' right line grows with the section.
        ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        For Each line As Label In {_leftLine, _rightLine}
            line.BorderStyle = BorderStyle.Fixed3D
            line.AutoSize = False
            line.Height = LineThickness
        Next
        _leftLine.Anchor = AnchorStyles.Left
        ' Anchoring to both sides stretches the right line across its whole cell.
        _rightLine.Anchor = AnchorStyles.Left Or AnchorStyles.Right

        Controls.Add(_leftLine, 0, 0)
        Controls.Add(New Label() With {
            .Text = title,
            .AutoSize = True,
            .UseMnemonic = False,
            .Anchor = AnchorStyles.Left
        }, 1, 0)
        Controls.Add(_rightLine, 2, 0)

        ' ResumeLayout(False) defers the layout pass until the parent lays the header out.
        ResumeLayout(False)
    End Sub

    ''' <summary>
    '''   Takes the width the divided line needs, so that it reaches the
    '''   edge of the section, and sizes the short left line to the font.
    ''' </summary>
    Friend Sub FitTo(ByVal width As Integer, ByVal lineHeight As Integer)
        ' The minimum width forces the table to the section's width so the percent column fills
        ' the rest. A height of 0 leaves the height free.
        MinimumSize = New Size(width, 0)
        ' The left line is two font heights long, for example 30 pixels at a font height of 15.
        _leftLine.Width = lineHeight * 2
    End Sub

End Class
