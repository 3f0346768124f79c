' Event handlers for the map marker context menu and the status bar of the main form. The marker
' commands find the APRS object whose tag matches the tag of contextMenuMarker, then beacon it or
' remove it. Removal sends a remove beacon, takes the marker off objectOverlay, drops the object
' from objects and saves the list. Status label clicks either toggle state directly or call
' PerformClick on the matching menu item, so the connect and disconnect logic stays in the menu
' handlers.
Imports GMap.NET.WindowsForms

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    Implements IMessageFilter

    Private Sub RemoveAPRSObjectToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveAPRSObjectToolStripMenuItem.Click
        ' Find returns the first object whose tag equals the marker's tag, or Nothing when none
        ' matches, which the check below handles as a no-op.
        Dim APRSObject As APRSObject = objects.Find(Function(obj) obj.tag = contextMenuMarker.Tag.ToString)
        Try
            If APRSObject IsNot Nothing Then
                Log("RemoveAPRSObjectToolStripMenuItem_Click: Removing APRS Object " & APRSObject.objectName)
                ' The remove beacon is sent while the object is still in the list. Only after that
                ' are its marker and list entry removed, and then the remaining objects are saved.
                SendObjectRemoveBeacon(APRSObject)
                objectOverlay.Markers.Remove(APRSObject.symbol)
                objects.Remove(APRSObject)
                SaveAPRSObjects()
            End If
        Catch ex As Exception
            Log("!!Error in RemoveAPRSObjectToolStripMenuItem_Click: Removing APRS Object: " & ex.Message)
        End Try
    End Sub

    Private Sub BeaconNowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BeaconNowToolStripMenuItem.Click
        Dim APRSObject As APRSObject = objects.Find(Function(obj) obj.tag = contextMenuMarker.Tag.ToString)
        Try
            If APRSObject IsNot Nothing Then
                Log("BeaconNowToolStripMenuItem_Click: Beaconing APRS Object " & APRSObject.objectName)
                SendObjectBeacon(APRSObject)
                APRSObject.lastBeacon = DateTime.Now
                ' The menu text shows only the time part of lastBeacon, for example "Last Beacon:
                ' 14:05".
                LastBeaconToolStripMenuItem.Text = "Last Beacon: " & APRSObject.lastBeacon.ToShortTimeString
            End If
        Catch ex As Exception
            Log("!!Error in BeaconNowToolStripMenuItem_Click: Beaconing APRS Object: " & ex.Message)
        End Try
    End Sub

    Private Sub CopyLocationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyLocationToolStripMenuItem.Click
        ' _mouseGrid is recomputed from the last mouse position before the copy, so the field
        ' matches the clicked spot.
        _mouseGrid = ConvertLatLonToGrid(_mouseLatitude, _mouseLongitude)
        Dim text As String = "Latitude: " & formatDisplayDegrees(_mouseLatitude, 0) & ", Longitude: " & formatDisplayDegrees(_mouseLongitude, 1)
        My.Computer.Clipboard.SetText(text)
    End Sub

    Private Sub CopyGridToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CopyGridToolStripMenuItem.Click
        _mouseGrid = ConvertLatLonToGrid(_mouseLatitude, _mouseLongitude)
        Dim text As String = "Grid Square: " & _mouseGrid
        My.Computer.Clipboard.SetText(text)
    End Sub

    Private Sub RemoveMyAPRSObjectsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RemoveMyAPRSObjectsToolStripMenuItem.Click
        Log("RemoveMyAPRSObjectsToolStripMenuItem_Click: Removing all APRS Objects:")
        Try
            ' The loop walks a ToList snapshot because removing items from objects while
            ' enumerating objects itself would throw InvalidOperationException.
            For Each APRSObject In objects.ToList
                If APRSObject IsNot Nothing Then
                    Log("Removing APRS Object: " & APRSObject.objectName)
                    SendObjectRemoveBeacon(APRSObject)
                    objectOverlay.Markers.Remove(APRSObject.symbol)
                    objects.Remove(APRSObject)
                End If
            Next
        Catch ex As Exception
            ' An exception stops the loop, so objects after the failing one stay in the list and
            ' on the map.
            Log("!!Error in RemoveMyAPRSObjectsToolStripMenuItem_Click: Removing all APRS Objects: " & ex.Message)
        End Try
        ' Saving sits outside the Try, so any removals made before a failure are still written.
        SaveAPRSObjects()
    End Sub

    Private Sub BeaconAllMyAPRSObjectsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BeaconAllMyAPRSObjectsToolStripMenuItem.Click
        ' Beaconing needs either APRS-IS or at least one connected TNC. Because And does not
        ' short-circuit, Tncs.Any is evaluated even when APRS-IS is connected.
        If Not _APRSISConnected And Not Tncs.Any(Function(tnc) tnc.IsConnected) Then MsgBox("No active connections. Please connect a TNC or APRS-IS first.", MsgBoxStyle.Critical, "No active connections") : Exit Sub
        Log("BeaconAllMyAPRSObjectsToolStripMenuItem_Click: Beaconing all APRS Objects:")
        Try
            For Each APRSObject In objects
                If APRSObject IsNot Nothing Then
                    Log("Beaconing APRS Object: " & APRSObject.objectName)
                    SendObjectBeacon(APRSObject)
                    ' Each object gets its own timestamp just after its beacon is sent. Unlike the
                    ' single-object handler, the Last Beacon menu text is not changed here.
                    APRSObject.lastBeacon = DateTime.Now
                End If
            Next
        Catch ex As Exception
            Log("!!Error in BeaconAllMyAPRSObjectsToolStripMenuItem_Click: Beaconing all APRS Objects: " & ex.Message)
        End Try
    End Sub

    Private Sub TNCStatusLabel_Click(sender As Object, e As EventArgs) Handles TNCStatusLabel.Click
        ' Clicking the TNC label toggles only _tnc1, not any other entries in Tncs.
        ToggleTncConnection(_tnc1)
    End Sub

    Private Sub GPSStatusLabel_Click(sender As Object, e As EventArgs) Handles GPSStatusLabel.Click
        ConnectGPSToolStripMenuItem.PerformClick()
    End Sub

    Private Sub APRSISStatusLabel_Click(sender As Object, e As EventArgs) Handles APRSISStatusLabel.Click
        ConnectAPRSISToolStripMenuItem.PerformClick()
    End Sub

    Private Sub BeaconStatusLabel_Click(sender As Object, e As EventArgs) Handles BeaconStatusLabel.Click
        ' The click flips beaconing on or off based on _beaconingEnabled.
        If _beaconingEnabled = False Then
            EnableBeaconing()
        Else
            DisableBeaconing()
        End If
    End Sub

    Private Sub ToolStripStatusLabel11_Click(sender As Object, e As EventArgs) Handles ToolStripStatusLabel11.Click
        ShowWeatherRadarToolStripMenuItem.PerformClick()
    End Sub

    Private Sub InitializeStatusBarToolTips()
        ' Item ToolTipText is shown only while ShowItemToolTips is True.
        StatusStrip1.ShowItemToolTips = True
        ' The TNC label tooltips come from UpdateTncStatusLabels, not from the fixed strings
        ' below.
        UpdateTncStatusLabels()
        GPSStatusLabel.ToolTipText = "GPS receiver connection status - click to connect or disconnect"
        APRSISStatusLabel.ToolTipText = "APRS-IS connection status - click to connect or disconnect"
        serverLinkLabel.ToolTipText = "APRS-IS server in use - click to open the server status page"
        ToolStripStatusLabel11.ToolTipText = "NexRad Weather Radar status - click to show or hide"
        UpdateStatusLabel.ToolTipText = "PinPoint APRS version check - click to open the download page"
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base Form disposal still runs if disposing components
        ' throws.
        Try
            ' Components are disposed only when disposing is True, which is the explicit Dispose
            ' call path and not finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
