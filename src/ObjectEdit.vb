Imports GMap.NET
Imports GMap.NET.WindowsForms

''' <summary>
''' Adds or edits one of my APRS objects. Main opens the default instance: for a new object it
''' clears the text boxes first, for an edit it puts the object's name in TextBox1. Either way
''' objectLocation is where the object stands. OK stores the object, saves the list and beacons it.
''' TextBox1 = name, TextBox2 = comment, TextBox3 = beacon interval in minutes, TextBox6 = symbol.
''' </summary>
Public Class ObjectEdit
    Public Shared objectLocation As PointLatLng
    ''' <summary>
    ''' Shared, so a new object starts with the symbol chosen last time.
    ''' </summary>
    Private Shared symbolTable As String = "/"
    Private Shared symbolID As String = "/"
    ''' <summary>The object being edited, or Nothing when a new one is being added.</summary>
    Private _editing As Main.APRSObject

    ''' <summary>
    ''' The default instance is shown again and again, so the fields are filled each time it
    ''' becomes visible rather than once at Load.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Not Visible Then Exit Sub
        _editing = If(TextBox1.Text = "", Nothing, Main.objects.Find(Function(o) o.objectName = TextBox1.Text))
        If _editing IsNot Nothing Then
            TextBox2.Text = _editing.comment
            TextBox3.Text = _editing.intervalMinutes.ToString()
            symbolTable = _editing.symboltable
            symbolID = _editing.symbolID
            ShowNameCheckBox.Checked = _editing.showTooltip
            Tnc1CheckBox.Checked = _editing.isSentOnTnc1
            Tnc2CheckBox.Checked = _editing.isSentOnTnc2
            AprsIsCheckBox.Checked = _editing.isSentToAprsIs
        Else
            If TextBox3.Text = "" Then TextBox3.Text = "30"
            ' A new object goes wherever objects are switched on.
            Tnc1CheckBox.Checked = Main.IsObjectSendingSwitchedOn(BeaconDestination.Tnc1)
            Tnc2CheckBox.Checked = Main.IsObjectSendingSwitchedOn(BeaconDestination.Tnc2)
            AprsIsCheckBox.Checked = Main.IsObjectSendingSwitchedOn(BeaconDestination.AprsIs)
        End If
        ShowSymbol()
        Text = If(_editing Is Nothing, "Add APRS Object", "Edit APRS Object")
    End Sub

    Private Sub ShowSymbol()
        TextBox6.Text = symbolTable & symbolID
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim objectName As String = TextBox1.Text.Trim()
        Dim interval As Integer
        If objectName = "" Then
            MsgBox("Please enter an Object Name", MsgBoxStyle.Exclamation, "Object Name")
            Exit Sub
        End If
        If Not Integer.TryParse(TextBox3.Text.Trim(), interval) OrElse interval < 1 Then
            MsgBox("Please enter the beacon interval in whole minutes", MsgBoxStyle.Exclamation, "Beacon Interval")
            Exit Sub
        End If
        ' A symbol typed without Enter still counts.
        If TextBox6.Text.Length = 2 Then
            symbolTable = TextBox6.Text.Substring(0, 1)
            symbolID = TextBox6.Text.Substring(1, 1)
        End If

        Try
            Dim obj As Main.APRSObject = _editing
            If obj Is Nothing Then
                obj = New Main.APRSObject With {.tag = "objwpt" & Guid.NewGuid().ToString("N")}
                obj.symbol = New MapIcon(objectLocation, symbolTable, symbolID, objectName, 90, True)
                StyleObjectIcon(obj.symbol)
                obj.symbol.Tag = obj.tag
                Main.objects.Add(obj)
                Main.objectOverlay.Markers.Add(obj.symbol)
            Else
                ' Stations key objects by name, so a renamed object is killed under its old name.
                If obj.objectName <> objectName Then Main.SendObjectRemoveBeacon(obj)
                obj.symbol.SetImage(symbolTable, symbolID, 90)
            End If
            obj.objectName = objectName
            obj.comment = TextBox2.Text.Trim()
            obj.intervalMinutes = interval
            obj.symboltable = symbolTable
            obj.symbolID = symbolID
            obj.latitude = objectLocation.Lat
            obj.longitude = objectLocation.Lng
            obj.showTooltip = ShowNameCheckBox.Checked
            obj.isSentOnTnc1 = Tnc1CheckBox.Checked
            obj.isSentOnTnc2 = Tnc2CheckBox.Checked
            obj.isSentToAprsIs = AprsIsCheckBox.Checked
            obj.symbol.ToolTipText = objectName
            obj.symbol.ToolTipMode = If(obj.showTooltip, MarkerTooltipMode.Always, MarkerTooltipMode.OnMouseOver)

            Main.SaveAPRSObjects()
            Main.SendObjectBeacon(obj)
            obj.lastBeacon = DateTime.Now
            Main.MapControl1.Invalidate()
        Catch ex As Exception
            Log("!!Error in ObjectEdit: " & ex.Message)
        End Try
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>The tooltip look of object markers, as LoadAPRSObjects gives them.</summary>
    Private Shared Sub StyleObjectIcon(icon As MapIcon)
        icon.TooltipStyle = TooltipStyle.Rounded
        icon.TooltipCornerRadius = 0
        icon.TooltipBackColor = My.Settings.mapTooltipBackgroundColor
        icon.TooltipBackOpacity = My.Settings.mapTooltipOpacity / 100.0
        icon.TooltipBorderColor = My.Settings.mapTooltipBorderColor
        icon.TooltipBorderOpacity = My.Settings.mapTooltipOpacity / 100.0
        icon.TooltipBorderWidth = 1
        icon.TooltipTextColor = My.Settings.mapTooltipFontColor
        icon.TooltipLeaderLine = True
        icon.TooltipLeaderLineWidth = 1
        icon.TooltipLeaderLineAnchorOffset = New Point(My.Settings.mapIconSizeInPixels / 2, My.Settings.mapIconSizeInPixels / 2)
        icon.ToolTip.Format.LineAlignment = StringAlignment.Center
        icon.ToolTip.Format.Alignment = StringAlignment.Center
        icon.TooltipFont = New Font("Arial", My.Settings.mapTooltipFontSize, FontStyle.Regular)
        icon.TooltipMaxWidth = 0
        icon.TooltipPaddingH = 3
        icon.TooltipPaddingV = 3
    End Sub

    Private Sub leftIconButton_Click(sender As Object, e As EventArgs) Handles leftIconButton.Click
        StepSymbol(-1)
    End Sub

    Private Sub rightIconButton_Click(sender As Object, e As EventArgs) Handles rightIconButton.Click
        StepSymbol(1)
    End Sub

    ''' <summary>
    ''' Steps through the symbols as waypointEdit does: past "!" (33) or 127 it wraps round and
    ''' swaps between the "/" and "\" tables.
    ''' </summary>
    Private Sub StepSymbol(direction As Integer)
        Dim asciiVal As Integer = Asc(symbolID) + direction
        If asciiVal < 33 OrElse asciiVal > 127 Then
            asciiVal = If(asciiVal < 33, 127, 33)
            symbolTable = If(symbolTable = "/", "\", "/")
        End If
        symbolID = Chr(asciiVal)
        ShowSymbol()
    End Sub

    Private Sub TextBox6_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox6.KeyPress
        ' Table first and symbol second; Enter applies a full two-character entry.
        If e.KeyChar = Chr(13) And Len(TextBox6.Text) = 2 Then
            e.Handled = True
            symbolTable = TextBox6.Text.Substring(0, 1)
            symbolID = TextBox6.Text.Substring(1, 1)
            ShowSymbol()
        End If
    End Sub
End Class
