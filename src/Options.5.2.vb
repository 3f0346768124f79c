' Handles the general and map pages of the options form: opening help and signup pages in the
' browser, and warning when a selected map provider needs an API key that is blank. It also keeps
' the callsign in step with both TNC settings panels, picks colors and manages the map tile cache.
' A cache purge runs in three steps. The click handler confirms and gathers paths on the UI
' thread, PurgeMapCacheWorker deletes on a thread-pool thread, and FinishPurgeMapCache reports
' back on the UI thread through BeginInvoke. Shared helpers parse callsigns and check TNC types
' and via path characters.
Imports System.Text.RegularExpressions
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports System.Threading

Partial Public Class Options
    Inherits System.Windows.Forms.Form

#Region "Options Form Window Properties and Methods"

    'Open the APRS Internet Service Javascript filter page
    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) _
        Handles LinkLabel1.LinkClicked
        ' Errors from starting the browser are caught and ignored, so a failure to open the page
        ' does not raise out of the click handler.
        Try
            Diagnostics.Process.Start("http://www.aprs-is.net/javAPRSFilter.aspx")
        Catch ex As Exception
        End Try
    End Sub

    'Open Paypal donation page
    Private Sub PictureBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles PictureBox2.Click
        Process.Start("https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID&source=url")
    End Sub

    Private Sub ShowStadiaKeyWarning()
        MessageBox.Show("A free Stadia Maps API key is required to use Stamen maps." & vbCrLf & vbCrLf & _
                        "Sign up at: https://client.stadiamaps.com/signup/", "Stadia Maps API Key Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub StadiaAPIKeyTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles StadiaAPIKeyTextbox.Leave
        ' Warns only while _optionsLoaded is set, and only when the selected provider is in
        ' StamenProviders and the key box is empty or whitespace.
        If _optionsLoaded AndAlso MapProviderComboBox.SelectedItem IsNot Nothing AndAlso _
           StamenProviders.Contains(MapProviderComboBox.SelectedItem.ToString()) AndAlso _
           String.IsNullOrWhiteSpace(StadiaAPIKeyTextbox.Text) Then
            ShowStadiaKeyWarning()
        End If
    End Sub

    Private Sub Label122_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) _
        Handles Label122.LinkClicked
        Try
            Process.Start("https://client.stadiamaps.com/signup/")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Label124_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) _
        Handles Label124.LinkClicked
        Try
            Process.Start("https://www.openaip.net")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OpenAipAPIKeyTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles OpenAipAPIKeyTextbox.Leave
        ' The same check for the provider whose display text is exactly "OpenAIP"; leaving the box
        ' only warns and does not change the key.
        If _optionsLoaded AndAlso MapProviderComboBox.SelectedItem IsNot Nothing AndAlso _
           MapProviderComboBox.SelectedItem.ToString() = "OpenAIP" AndAlso _
           String.IsNullOrWhiteSpace(OpenAipAPIKeyTextbox.Text) Then
            MessageBox.Show("An OpenAIP API key is required to use OpenAIP tiles." & vbCrLf & vbCrLf & _
                            "Sign up at: https://www.openaip.net", "OpenAIP API Key Required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub WhyDonateLink_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) _
        Handles WhyDonateLink.LinkClicked
        ' Using disposes the dialog once it closes; passing Me makes the options form its owner.
        Using whyDonate As New WhyDonateForm()
            whyDonate.ShowDialog(Me)
        End Using
    End Sub

    Private Sub CallsignTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles CallsignTextbox.TextChanged
        ' The callsign is pushed to both TNC panels only once _isTncSettingsLoaded is set, but the
        ' Cancel button state is updated on every change.
        If _isTncSettingsLoaded Then
            Tnc1SettingsPanel.SetCallsign(CallsignTextbox.Text)
            Tnc2SettingsPanel.SetCallsign(CallsignTextbox.Text)
        End If
        UpdateCancelButtonForCallsign()
    End Sub

    ''' <summary>
    ''' Normalizes like ParseCallsign (trim, Ø to zero, uppercase), so "nØcall" becomes "N0CALL" and
    ''' counts as a placeholder, as does an empty or all-space entry; while it is one,
    ''' UpdateCancelButtonForCallsign keeps Cancel disabled.
    ''' </summary>
    Private Function IsPlaceholderCallsign() As Boolean
        Dim newCallsign As String = CallsignTextbox.Text.Trim().Replace("Ø", "0").ToUpperInvariant()
        Return newCallsign = "N0CALL" OrElse newCallsign = "NOCALL" OrElse String.IsNullOrEmpty(newCallsign)
    End Function

    Private Sub UpdateCancelButtonForCallsign()
        OptionsCancelButton.Enabled = Not IsPlaceholderCallsign()
    End Sub

    Private Sub CheckBox23_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles CheckBox23.CheckedChanged
        ' Checking CheckBox23 is undone at once while TextBox22 is empty or whitespace, so it can
        ' only stay checked once that text is filled in. The unchecking raises this handler again,
        ' which then does nothing.
        If CheckBox23.Checked And TextBox22.Text.Trim() = "" Then
            CheckBox23.Checked = False
        End If
    End Sub

#End Region

#Region "Map Settings Window Methods"

    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Reports whether the map control's cache manager managed to optimize the database;
        ' nothing else changes.
        If Main.MapControl1.Manager.OptimizeMapDb(Nothing) Then
            MessageBox.Show("Cache database optimized.", "Done", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("The cache database could not be optimized right now.", "Optimize Cache", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub btnPurgeCache_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles btnPurgeCache.Click
        Dim confirm As DialogResult = MessageBox.Show("This will delete all downloaded map tiles. Tiles will be re-fetched from the network on demand." & _
                                                      Environment.NewLine & Environment.NewLine & "Continue?", _
                                                      "Purge Map Cache", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        If confirm <> Windows.Forms.DialogResult.Yes Then
            Exit Sub
        End If
        ' The purge needs the SQLite cache's folder to locate the active database file; if the
        ' primary cache is some other type or has no folder, nothing is deleted.
        Dim cache As CacheProviders.SQLitePureImageCache = TryCast(GMaps.Instance.PrimaryCache, CacheProviders.SQLitePureImageCache)
        If cache Is Nothing OrElse String.IsNullOrEmpty(cache.GtileCache) Then
            MessageBox.Show("The map cache is not available.", "Purge Cache", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' Pending tile caching is cancelled first so it does not keep writing tiles while they are
        ' deleted. The paths and map control are read here on the UI thread and passed in, so the
        ' worker needs no UI values itself. The button and wait cursor stay in their busy state
        ' until FinishPurgeMapCache restores them.
        Main.MapControl1.Manager.CancelTileCaching()
        Dim cacheDir As String = Main.MapControl1.CacheLocation
        ' The active database sits in the language subfolder of the cache folder; the worker keeps
        ' this file and deletes the other .gmdb files.
        Dim activeDatabasePath As String = System.IO.Path.Combine(cache.GtileCache, MapProviders.GMapProvider.LanguageStr, ActiveCacheDatabaseFileName)
        Dim mapControl As GMapControl = Main.MapControl1
        btnPurgeCache.Enabled = False
        Me.UseWaitCursor = True
        ThreadPool.QueueUserWorkItem(Sub(state) PurgeMapCacheWorker(cacheDir, activeDatabasePath, mapControl))
    End Sub

    Private Sub PurgeMapCacheWorker(ByVal cacheDir As String, ByVal activeDatabasePath As String, ByVal mapControl As GMapControl)
        Dim deletedTiles As Integer = 0
        Dim compactSucceeded As Boolean = False
        Dim deletedFiles As Integer = 0
        Dim skippedFiles As Integer = 0
        Dim errorMessage As String = Nothing
        Try
            ' The cutoff is one day in the future, so every stored tile, saved at or before now,
            ' counts as older and is deleted.
            deletedTiles = GMaps.Instance.PrimaryCache.DeleteOlderThan(DateTime.Now.AddDays(1), Nothing)
            GMaps.Instance.MemoryCache.Clear()
            ' A compaction failure is logged but not treated as an error; the flag is passed on so
            ' the result message can warn that the file size may not shrink.
            compactSucceeded = GMaps.Instance.OptimizeMapDb(Nothing)
            If Not compactSucceeded Then
                functions.Log("Options: map cache compaction did not complete; tiles were deleted but the file was not shrunk.")
            End If
            Dim activeDatabaseFullPath As String = System.IO.Path.GetFullPath(activeDatabasePath)
            ' Other .gmdb files anywhere under the cache folder are deleted one at a time, and a
            ' file that cannot be deleted is counted and logged without stopping the loop. Paths
            ' are compared in full form and without regard to case, so the active database is
            ' skipped even if its path differs only in casing.
            For Each leftoverFile As System.IO.FileInfo In New System.IO.DirectoryInfo(cacheDir).GetFiles("*.gmdb", System.IO.SearchOption.AllDirectories)
                If String.Equals(leftoverFile.FullName, activeDatabaseFullPath, System.StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                Try
                    leftoverFile.Delete()
                    deletedFiles += 1
                Catch ex As Exception
                    skippedFiles += 1
                    functions.Log("Options: could not delete map cache file " & leftoverFile.FullName & ": " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            ' Any other failure stops the rest of the purge; its message is handed to
            ' FinishPurgeMapCache, which then shows an error instead of the summary.
            errorMessage = ex.Message
            functions.Log("Options: map cache purge failed: " & ex.Message)
        End Try
        Try
            ' Both callbacks are posted with BeginInvoke, and only if the target is not disposed
            ' and has a handle, since the form or map may have been closed while the purge ran.
            If mapControl IsNot Nothing AndAlso Not mapControl.IsDisposed AndAlso mapControl.IsHandleCreated Then
                mapControl.BeginInvoke(New Action(AddressOf mapControl.ReloadMap))
            End If
            If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                Me.BeginInvoke(New Action(Sub() FinishPurgeMapCache(cacheDir, deletedTiles, compactSucceeded, deletedFiles, skippedFiles, errorMessage)))
            End If
        Catch ex As Exception
            functions.Log("Options: could not report map cache purge result: " & ex.Message)
        End Try
    End Sub

    Private Sub FinishPurgeMapCache(ByVal cacheDir As String, ByVal tilesDeleted As Integer, ByVal isCompacted As Boolean, _
                                    ByVal filesDeleted As Integer, ByVal filesSkipped As Integer, ByVal errorMessage As String)
        ' The cursor and button are restored before anything else, so they recover even when the
        ' purge failed.
        Me.UseWaitCursor = False
        btnPurgeCache.Enabled = True
        Dim cacheSizeBytes As Double = 0
        Dim databaseCount As Integer = 0
        Try
            ' The size and file count are recounted from disk after the purge; if listing fails,
            ' they show as zero.
            For Each dbFile As System.IO.FileInfo In New System.IO.DirectoryInfo(cacheDir).GetFiles("*.gmdb", IO.SearchOption.AllDirectories)
                cacheSizeBytes += dbFile.Length
                databaseCount += 1
            Next
        Catch ex As Exception
            functions.Log("Options: could not read map cache size: " & ex.Message)
        End Try
        cacheLocationTextBox.Text = cacheDir
        dbsTextBox.Text = databaseCount.ToString()
        ' Bytes are divided by 1,048,576 (1024 × 1024) to show megabytes, e.g. 5,242,880 bytes
        ' shows as 5.
        cacheSizeTextBox.Text = (cacheSizeBytes / 1048576.0).ToString()
        If errorMessage IsNot Nothing Then
            MessageBox.Show("The map cache could not be purged: " & errorMessage, "Purge Cache", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' The icon starts as Information and becomes Warning if compaction failed or any unused
        ' file was left. For example, 120 tiles deleted with 2 files skipped gives a Warning
        ' summary ending with the skipped count.
        Dim resultText As String = String.Format("Map cache purged. {0} tile(s) deleted.", tilesDeleted)
        If filesDeleted > 0 Then
            resultText &= String.Format(" {0} unused cache file(s) removed.", filesDeleted)
        End If
        Dim resultIcon As MessageBoxIcon = MessageBoxIcon.Information
        If Not isCompacted Then
            resultText &= Environment.NewLine & Environment.NewLine & _
                          "The cache file could not be compacted right now, so its size on disk may not shrink until the next purge."
            resultIcon = MessageBoxIcon.Warning
        End If
        If filesSkipped > 0 Then
            resultText &= Environment.NewLine & Environment.NewLine & _
                          String.Format("{0} unused cache file(s) could not be deleted.", filesSkipped)
            resultIcon = MessageBoxIcon.Warning
        End If
        MessageBox.Show(resultText, "Purge Cache", MessageBoxButtons.OK, resultIcon)
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' Each color dialog is seeded with the swatch button's current color, and the swatch
        ' changes only when the user confirms with OK.
        ColorDialog1.Color = Button4.BackColor
        If ColorDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Button4.BackColor = ColorDialog1.Color
        End If
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        ColorDialog1.Color = Button7.BackColor
        If ColorDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Button7.BackColor = ColorDialog1.Color
        End If
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        ColorDialog1.Color = Button9.BackColor
        If ColorDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Button9.BackColor = ColorDialog1.Color
        End If
    End Sub

    'Split a callsign into its base callsign and SSID. The letter Ø is read as zero.
    'When an AX.25 SSID is required, the SSID must be a number from 1 to 15; otherwise
    'it may be one or two letters or digits. An SSID of 0 is dropped.
    'False is returned for an invalid callsign or SSID.
    Friend Shared Function ParseCallsign(ByVal fullCallsign As String, ByRef baseCallsign As String, _
                                         ByRef ssid As String, ByVal requiresAx25Ssid As Boolean) As Boolean
        ' Both outputs are cleared first, so on a False return they are empty, except that
        ' baseCallsign stays set when only the SSID is rejected.
        baseCallsign = String.Empty
        ssid = String.Empty
        If String.IsNullOrWhiteSpace(fullCallsign) Then
            Return False
        End If
        ' Examples after normalizing: "ab1cd-7" gives base AB1CD and SSID 7; "A-B-C" has three
        ' parts and fails; "-5" has an empty base and fails; "AB1CD-" has an empty SSID and fails.
        ' The base is only checked for being non-empty.
        Dim splitCallsign() As String = fullCallsign.Trim().Replace("Ø", "0").ToUpperInvariant().Split("-")
        If splitCallsign.Length > 2 Then
            Return False
        End If
        If String.IsNullOrEmpty(splitCallsign(0)) Then
            Return False
        End If
        baseCallsign = splitCallsign(0)
        If splitCallsign.Length = 2 Then
            Dim newSsid As String = splitCallsign(1)
            If String.IsNullOrEmpty(newSsid) Then
                Return False
            ElseIf newSsid = "0" Then
                ssid = String.Empty
                Return True
            ElseIf requiresAx25Ssid Then
                Dim ssidValue As Integer
                ' The numeric check keeps the original text, so "05" passes as 5 but is returned
                ' as "05", while "16" and "A" fail.
                If Not Integer.TryParse(newSsid, ssidValue) OrElse ssidValue < 1 OrElse ssidValue > 15 Then
                    Return False
                End If
            ElseIf Not Regex.IsMatch(newSsid, "^[A-Z0-9]{1,2}$") Then
                Return False
            End If
            ssid = newSsid
        End If
        Return True
    End Function

    Private Sub TrackBarAnimInterval_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles TrackBarAnimInterval.ValueChanged
        ' Shows the slider value in milliseconds each time it moves.
        Label126.Text = TrackBarAnimInterval.Value.ToString() & " ms"
    End Sub

    ' Returns True if the TNC type accepts an extended SSID.
    Friend Shared Function TncSupportsExtendedSsid(ByVal tncTypeName As String) As Boolean
        ' Only one type name is listed, matched without regard to case; any other name, including
        ' Nothing, returns False.
        Return Array.Exists(New String() {"LoRa APRS TNC2"}, Function(name) String.Equals(name, tncTypeName, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Returns True if the path holds only uppercase letters, digits, commas and hyphens.
    ' Used for the iGate VIA path.
    Friend Shared Function IsValidPathCharacters(ByVal path As String) As Boolean
        ' The pattern allows zero characters, so an empty path is valid. Lowercase letters and
        ' spaces fail, so callers uppercase and strip spaces first, as IGateTncPanel's
        ' SanitizePath does.
        Return Regex.IsMatch(path, "^[A-Z0-9,\-]*$")
    End Function

    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Try
            Process.Start("https://carto.com/basemaps/apikey/")
        Catch ex As Exception
        End Try
    End Sub

#End Region


End Class
