' A dialog for placing a named waypoint marker on the main map. The caller sets the shared
' waypointLocation before showing it. The icon is chosen as a two-character code: a table
' character followed by a symbol character. The left and right buttons step through the symbol
' characters, and pressing Enter in TextBox6 sets both characters at once. Each change redraws the
' preview in PictureBox1. Confirming adds the marker to Main.routesOverlay, flags the map content
' as changed and repaints the map.
Imports GMap.NET.WindowsForms
Public Class waypointEdit
    Public Shared waypointLocation As GMap.NET.PointLatLng
    ''' <summary>
    ''' These fields are Shared, so the last icon chosen stays as the default the next time the
    ''' dialog opens.
    ''' </summary>
    Private Shared symbolTable = "/"
    Private Shared symbolID = "/"

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If TextBox1.Text = "" Then
            MsgBox("Please enter a Waypoint Name", MsgBoxStyle.Exclamation, "Waypoint Name")
        Else
            ' The marker is built from the current table and symbol characters, with the text box
            ' contents as its label.
            Dim pMarker As New PinPoint.MapIcon(waypointLocation, symbolTable, symbolID, TextBox1.Text, 90, False)
            pMarker.TooltipStyle = TooltipStyle.Rounded
            pMarker.TooltipCornerRadius = 0
            pMarker.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
            ' The opacity setting is read as a percentage and turned into a fraction, so a setting
            ' of 80 gives 0.8.
            pMarker.TooltipBackOpacity = My.Settings.mapTooltipOpacity / 100
            pMarker.TooltipBorderColor = My.Settings.mapTooltipBorderColor
            pMarker.TooltipBorderOpacity = My.Settings.mapTooltipOpacity / 100
            pMarker.TooltipBorderWidth = 1
            pMarker.TooltipTextColor = My.Settings.mapTooltipFontColor
            pMarker.ToolTipMode = CType(My.Settings.mapToolTipMode, MarkerTooltipMode)
            pMarker.TooltipLeaderLine = True
            pMarker.TooltipLeaderLineWidth = 1
            ' Half the icon size in each direction places the leader line anchor at the icon's
            ' centre. For example, 32 pixels gives (16, 16).
            pMarker.TooltipLeaderLineAnchorOffset = New System.Drawing.Point(My.Settings.mapIconSizeInPixels / 2, My.Settings.mapIconSizeInPixels / 2)
            pMarker.ToolTip.Format.LineAlignment = StringAlignment.Center
            pMarker.ToolTip.Format.Alignment = StringAlignment.Center
            pMarker.TooltipFont = New Font("Arial", My.Settings.mapTooltipFontSize, FontStyle.Regular)
            pMarker.TooltipMaxWidth = 0
            pMarker.TooltipPaddingH = 3
            pMarker.TooltipPaddingV = 3
            ' The tag takes the counter's value before it is incremented, so each marker this
            ' dialog adds gets a distinct tag.
            pMarker.Tag = "gpxwpt" & Main._GPXwaypointCounter.ToString
            Main._GPXwaypointCounter += 1 'gpx waypoint
            Main.routesOverlay.Markers.Add(pMarker)
            Main.NoteMapContentChanged()
            Main.MapControl1.Invalidate()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub leftIconButton_Click(sender As Object, e As EventArgs) Handles leftIconButton.Click

        Dim asciiVal As Integer
        asciiVal = Asc(symbolID)
        asciiVal = asciiVal - 1
        ' Going below 33 wraps to 127 and switches tables. For example, stepping left from "/!"
        ' gives "\" followed by Chr(127).
        If asciiVal < 33 Then
            asciiVal = 127
            If symbolTable = "/" Then
                symbolTable = "\"
            ElseIf symbolTable = "\" Then
                symbolTable = "/"
            End If
        End If
        symbolID = Chr(asciiVal)
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        TextBox6.Text = symbolTable & symbolID
    End Sub

    Private Sub rightIconButton_Click(sender As Object, e As EventArgs) Handles rightIconButton.Click
        Dim asciiVal As Integer
        asciiVal = Asc(symbolID)
        asciiVal = asciiVal + 1
        ' This mirrors the left button: going past 127 wraps to 33 and switches tables.
        If asciiVal > 127 Then
            asciiVal = 33
            If symbolTable = "/" Then
                symbolTable = "\"
            ElseIf symbolTable = "\" Then
                symbolTable = "/"
            End If
        End If
        symbolID = Chr(asciiVal)
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        TextBox6.Text = symbolTable & symbolID
    End Sub

    Private Sub TextBox6_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox6.KeyPress
        ' Enter is only acted on when exactly two characters are present. Other lengths are
        ' ignored and the previous icon is kept.
        If e.KeyChar = Chr(13) And Len(TextBox6.Text) = 2 Then
            e.Handled = True
            symbolTable = TextBox6.Text.Substring(0, 1)
            symbolID = TextBox6.Text.Substring(1, 1)
            PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        End If
    End Sub

    Private Sub waypointEdit_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub waypointEdit_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        Me.CancelButton = Button2
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
