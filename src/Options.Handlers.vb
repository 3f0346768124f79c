Imports System.Linq.Expressions
Imports System.Text.RegularExpressions
Imports System.Threading
Imports GMap.NET
Imports GMap.NET.CacheProviders
Imports GMap.NET.MapProviders
Imports Newtonsoft.Json

Partial Public Class Options
    Inherits System.Windows.Forms.Form

    ' The lowest the map-tile strength may be set.

    ' The storage folders the user has chosen on the Paths page so far. They are written to
    ' settings only when the choices are saved (see
    ' <see cref="DataLocationService.SaveDataFolderChoice"/>), so cancelling leaves the
    ' current locations untouched.


    Private Sub leftIconButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles leftIconButton.Click
        ' Steps back one character code. Going below 33 wraps to 127 and switches to the other
        ' symbol table, so the two tables form one loop. For example, "!" (33) in "/" goes to code
        ' 127 in "\". A table value other than the two slashes wraps without switching.
        Dim i As Integer = Asc(symbolID)
        i -= 1
        If i < 33 Then
            i = 127
            If symbolTable = "/" Then
                symbolTable = "\"
            ElseIf symbolTable = "\" Then
                symbolTable = "/"
            End If
        End If
        symbolID = Chr(i)
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        TextBox6.Text = symbolTable & symbolID
    End Sub

    Private Sub rightIconButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rightIconButton.Click
        ' Steps forward one character code. Going past 127 wraps to 33 and switches between the
        ' "/" and "\" tables, so stepping back undoes stepping forward.
        Dim i As Integer = Asc(symbolID)
        i += 1
        If i > 127 Then
            i = 33
            If symbolTable = "/" Then
                symbolTable = "\"
            ElseIf symbolTable = "\" Then
                symbolTable = "/"
            End If
        End If
        symbolID = Chr(i)
        PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        TextBox6.Text = symbolTable & symbolID
    End Sub

    Private Sub TextBox6_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox6.KeyPress
        ' Only Enter with exactly two characters in the box applies the text: the first character
        ' becomes the table and the second the symbol. Any other text is left in the box and not
        ' applied. Handled stops the Enter key from going any further.
        If e.KeyChar = Chr(13) And Len(TextBox6.Text) = 2 Then
            e.Handled = True
            symbolTable = TextBox6.Text.Substring(0, 1)
            symbolID = TextBox6.Text.Substring(1, 1)
            PictureBox1.Image = getIcon(symbolTable, symbolID, 90)
        End If
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Opens the page in the default browser. Errors are swallowed so a missing browser or a
        ' blocked launch does not bring down the dialog.
        Try
            Process.Start("http://www.aprs-is.net/javAPRSFilter.aspx")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PictureBox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.Click
        System.Diagnostics.Process.Start("https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID&source=url")
    End Sub

    Private Sub ShowStadiaKeyWarning()
        MessageBox.Show(
            "A free Stadia Maps API key is required to use Stamen maps." & vbNewLine & vbNewLine &
            "Sign up at: https://client.stadiamaps.com/signup/",
            "Stadia Maps API Key Required",
            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub

    Private Sub StadiaAPIKeyTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles StadiaAPIKeyTextbox.Leave
        ' Warns only for user edits after loading, only when a provider in StamenProviders is
        ' selected, and only when the key box is left blank or holds only spaces.
        If _optionsLoaded AndAlso
           MapProviderComboBox.SelectedItem IsNot Nothing AndAlso
           StamenProviders.Contains(MapProviderComboBox.SelectedItem.ToString()) AndAlso
           String.IsNullOrWhiteSpace(StadiaAPIKeyTextbox.Text) Then
            ShowStadiaKeyWarning()
        End If
    End Sub

    Private Sub Label122_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles Label122.LinkClicked
        Try
            Process.Start("https://client.stadiamaps.com/signup/")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Label124_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles Label124.LinkClicked
        Try
            Process.Start("https://www.openaip.net")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OpenAipAPIKeyTextbox_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenAipAPIKeyTextbox.Leave
        ' In case user does not register to openaip.net and does not enter the API key, inform him
        If _optionsLoaded AndAlso
           MapProviderComboBox.SelectedItem IsNot Nothing AndAlso
           MapProviderComboBox.SelectedItem.ToString() = "OpenAIP" AndAlso
           String.IsNullOrWhiteSpace(OpenAipAPIKeyTextbox.Text) Then
            MessageBox.Show(
            "An OpenAIP API key is required to use OpenAIP tiles." & vbNewLine & vbNewLine &
            "Sign up at: https://www.openaip.net",
            "OpenAIP API Key Required",
            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub


    Private Sub WhyDonateLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles WhyDonateLink.LinkClicked
        ' The Using block disposes the modal donation form once it closes.
        Using donateForm As New WhyDonateForm()
            donateForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub CallsignTextbox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CallsignTextbox.TextChanged
        ' Both TNC panels always get the same callsign, but only after their settings are loaded.
        ' The Cancel button state is updated on every change, including changes made while
        ' loading.
        If _isTncSettingsLoaded Then
            Tnc1SettingsPanel.SetCallsign(CallsignTextbox.Text)
            Tnc2SettingsPanel.SetCallsign(CallsignTextbox.Text)
        End If
        UpdateCancelButtonForCallsign()
    End Sub

    Private Function IsPlaceholderCallsign() As Boolean
        ' Trims the text, turns a slashed Ø into zero and uppercases it, so "nØcall " counts as
        ' the placeholder N0CALL. An empty or blank box also counts as a placeholder.
        Dim callsignNormalized As String = CallsignTextbox.Text.Trim().Replace("Ø", "0").ToUpperInvariant()
        Return callsignNormalized = "N0CALL" OrElse callsignNormalized = "NOCALL" OrElse String.IsNullOrEmpty(callsignNormalized)
    End Function

    Private Sub UpdateCancelButtonForCallsign()
        ' With no real callsign entered the user cannot cancel out of the dialog and must enter a
        ' callsign first.
        OptionsCancelButton.Enabled = Not IsPlaceholderCallsign()
    End Sub

    Private Sub CheckBox23_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox23.CheckedChanged
        ' The box cannot stay ticked while TextBox22 is blank. Unticking raises this handler
        ' again, but the condition is then false, so it stops there.
        If CheckBox23.Checked = True And TextBox22.Text.Trim() = "" Then
            CheckBox23.Checked = False
        End If
    End Sub

    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Runs on the UI thread, so the dialog is unresponsive until the optimize call returns.
        ' The confirmation is then shown only if the optimize call succeeded.
        If Main.MapControl1.Manager.OptimizeMapDb(Nothing) Then
            MessageBox.Show("Cache database optimized.", "Done", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("The cache database could not be optimized right now.", "Optimize", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

#Region "Map appearance"

    ' Adjusts how strongly the map tiles are drawn, so the maps can be made paler.

    ''' <summary>
    ''' Shows the saved map-tile strength and saturation on the Map page.
    ''' </summary>
    Private Sub LoadMapAppearance()
        ' Clamps the saved values into the track bars' ranges, because setting a Value outside a
        ' TrackBar's Minimum–Maximum throws. A saved strength of 5 shows as 20% and 150 shows as
        ' 100%.
        MapStrengthTrackBar.Value = Math.Min(100, Math.Max(MinMapStrengthPercent, My.Settings.mapTileStrengthPercent))
        MapSaturationTrackBar.Value = Math.Min(100, Math.Max(0, My.Settings.mapTileSaturationPercent))
        ' The labels are also set here because ValueChanged does not fire when the saved value
        ' equals the bar's current value, which would leave a label blank.
        MapStrengthValueLabel.Text = MapStrengthTrackBar.Value & "%"
        MapSaturationValueLabel.Text = MapSaturationTrackBar.Value & "%"
    End Sub

    Private Sub MapStrengthTrackBar_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MapStrengthTrackBar.ValueChanged
        ' Keeps the label in step while dragging. The value is only stored by SaveMapAppearance.
        MapStrengthValueLabel.Text = MapStrengthTrackBar.Value & "%"
    End Sub

    Private Sub MapSaturationTrackBar_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MapSaturationTrackBar.ValueChanged
        MapSaturationValueLabel.Text = MapSaturationTrackBar.Value & "%"
    End Sub

    ''' <summary>
    ''' Saves the map-tile strength and saturation.
    ''' </summary>
    Private Sub SaveMapAppearance()
        ' The track bars were clamped on load, so the stored strength is always between 20 and 100
        ' and the saturation between 0 and 100.
        My.Settings.mapTileStrengthPercent = MapStrengthTrackBar.Value
        My.Settings.mapTileSaturationPercent = MapSaturationTrackBar.Value
    End Sub

#End Region

#Region "Paths page"

    Private Sub LoadFolderChoices()
        ' A missing override becomes an empty string. Throughout this page, empty means "use the
        ' default folder".
        _chosenDataFolder = If(My.Settings.dataFolderOverride, String.Empty)
        _chosenTileCacheFolder = If(My.Settings.tileCacheFolderOverride, String.Empty)
        ' The copy box starts ticked only when a copy source is already pending in settings.
        TileCacheCopyCheckBox.Checked = Not String.IsNullOrWhiteSpace(My.Settings.tileCacheCopyFrom)
        ' Settings are loaded first because this reads the chosen-folder fields.
        RefreshFolderControls()
    End Sub

    Private Sub SaveFolderChoices()
        DataLocationService.SaveDataFolderChoice(_chosenDataFolder)
        DataLocationService.SaveTileCacheFolderChoice(_chosenTileCacheFolder, TileCacheCopyCheckBox.Checked)
    End Sub

    Private Sub RefreshFolderControls()
        ' A box shows the default path when there is no override, so it never appears empty.
        DataFolderTextBox.Text = If(String.IsNullOrWhiteSpace(_chosenDataFolder), DataLocationService.DefaultDataFolder, _chosenDataFolder)
        TileCacheFolderTextBox.Text = If(String.IsNullOrWhiteSpace(_chosenTileCacheFolder), DataLocationService.DefaultTileCacheFolder, _chosenTileCacheFolder)

        ' Reset is only offered while an override is chosen, because resetting only clears the
        ' override.
        DataFolderResetButton.Enabled = Not String.IsNullOrWhiteSpace(_chosenDataFolder)
        TileCacheFolderResetButton.Enabled = Not String.IsNullOrWhiteSpace(_chosenTileCacheFolder)

        ' Compares the displayed choice with the folder in use now, not with the default. The copy
        ' option therefore shows whenever OK would move the tile cache somewhere new, including
        ' back to the default.
        Dim chosenTileCacheIsOverride As Boolean = Not DataLocationService.IsSameFolder(TileCacheFolderTextBox.Text, DataLocationService.TileCacheFolder)
        TileCacheCopyCheckBox.Visible = chosenTileCacheIsOverride
        If chosenTileCacheIsOverride Then
            ' Shows the size of the tile database in the current folder, rounded to whole
            ' megabytes: 157286400 bytes gives "150 MB".
            Dim sizeInMegabytes As Double = DataLocationService.GetTileDatabaseSize(DataLocationService.TileCacheFolder) / BytesPerMegabyte
            TileCacheCopyCheckBox.Text = "Copy my existing map pictures (" & sizeInMegabytes.ToString("0") & " MB) to the new folder"
        End If

        ' The restart hint appears when either folder would differ from the one in use. Otherwise
        ' a neutral note is shown.
        If Not DataLocationService.IsSameFolder(DataFolderTextBox.Text, DataLocationService.DataFolder) OrElse chosenTileCacheIsOverride Then
            DataFoldersHintLabel.Text = "Click OK, then restart PinPoint APRS to start using the new folder(s). Your existing files are copied across " &
                                        "and the originals are left where they are."
        Else
            DataFoldersHintLabel.Text = "Changes to these folders take effect the next time you start PinPoint APRS."
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the user cancels or the folder fails validation, so callers keep their
    ''' previous choice in both cases.
    ''' </summary>
    Private Function PickFolder(ByVal description As String, ByVal startFolder As String) As String
        Using dialog As New FolderBrowserDialog()
            dialog.Description = description
            dialog.ShowNewFolderButton = True
            ' The dialog starts in the current folder only if that folder still exists. Otherwise
            ' it opens at its own default start location.
            If Not String.IsNullOrWhiteSpace(startFolder) AndAlso IO.Directory.Exists(startFolder) Then
                dialog.SelectedPath = startFolder
            End If
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return Nothing
            End If

            ' ValidateFolder returns Nothing for a usable folder, or a reason that is shown to the
            ' user before returning Nothing.
            Dim validationError As String = DataLocationService.ValidateFolder(dialog.SelectedPath)
            If validationError IsNot Nothing Then
                MessageBox.Show(Me, "PinPoint can't use that folder: " & validationError & "." & vbNewLine & vbNewLine & "Please choose a different folder.",
                                "Folder not usable", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return Nothing
            End If

            Return dialog.SelectedPath
        End Using
    End Function

    Private Sub DataFolderBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataFolderBrowseButton.Click
        Try
            ' Starts the picker at the folder shown in the box, which is the default when no
            ' override is set.
            Dim choice As String = PickFolder("Choose where PinPoint keeps its messages, filters, saved objects and log files.", DataFolderTextBox.Text)
            If choice Is Nothing Then
                Return
            End If
            ' Choosing the default folder is stored as no override (empty). This keeps Reset
            ' disabled and means no override is saved.
            _chosenDataFolder = If(DataLocationService.IsSameFolder(choice, DataLocationService.DefaultDataFolder), String.Empty, choice)
            RefreshFolderControls()
        Catch ex As Exception
            functions.Log("Options.DataFolderBrowseButton_Click failed: " & ex.Message)
            MessageBox.Show(Me, "The folder could not be chosen: " & ex.Message, "Folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DataFolderResetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataFolderResetButton.Click
        ' Clearing the choice switches the box back to the default path. Nothing is written until
        ' the choices are saved.
        _chosenDataFolder = String.Empty
        RefreshFolderControls()
    End Sub

    Private Sub TileCacheFolderBrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TileCacheFolderBrowseButton.Click
        Try
            Dim choice As String = PickFolder("Choose where PinPoint keeps the map pictures it downloads. A drive with plenty of free space is best.", TileCacheFolderTextBox.Text)
            If choice Is Nothing Then
                Return
            End If
            ' As for the data folder, picking the default tile cache folder is stored as empty
            ' rather than as a path.
            _chosenTileCacheFolder = If(DataLocationService.IsSameFolder(choice, DataLocationService.DefaultTileCacheFolder), String.Empty, choice)
            RefreshFolderControls()
        Catch ex As Exception
            functions.Log("Options.TileCacheFolderBrowseButton_Click failed: " & ex.Message)
            MessageBox.Show(Me, "The folder could not be chosen: " & ex.Message, "Folder", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub TileCacheFolderResetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TileCacheFolderResetButton.Click
        ' Clearing the choice also hides the copy option again when the default is the folder in
        ' use.
        _chosenTileCacheFolder = String.Empty
        RefreshFolderControls()
    End Sub

#End Region

#Region "Maps page"

    Private Sub btnPurgeCache_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPurgeCache.Click
        If MessageBox.Show(
            "This will delete all downloaded map tiles. Tiles will be re-fetched from the network on demand." & Environment.NewLine &
            Environment.NewLine &
            "Continue?",
            "Purge Map Cache",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return
        End If

        ' The purge needs the SQLite tile cache and its folder path. Any other primary cache type,
        ' or an empty path, stops the purge before the map control is touched.
        Dim cache = TryCast(GMaps.Instance.PrimaryCache, SQLitePureImageCache)
        If cache Is Nothing OrElse String.IsNullOrEmpty(cache.GtileCache) Then
            MessageBox.Show("The map cache is not available.", "Purge Cache",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Stop any new background tile caching tasks from adding entries during the purge.
        Main.MapControl1.Manager.CancelTileCaching()

        ' Capture everything the worker needs before starting it
        Dim cacheDir = Main.MapControl1.CacheLocation
        ' Builds the path of the live database under the cache's language subfolder, so the worker
        ' can keep it while deleting the other .gmdb files.
        Dim activeDatabasePath = IO.Path.Combine(
            cache.GtileCache,
            GMapProvider.LanguageStr,
            ActiveCacheDatabaseFileName)
        ' These values are read here on the UI thread because the worker must not read form or
        ' control properties itself.
        Dim mapCtrl = Main.MapControl1

        ' The button stays disabled and the wait cursor stays on until FinishPurgeMapCache runs,
        ' so a second purge cannot be started while one is running.
        btnPurgeCache.Enabled = False
        UseWaitCursor = True

        ' Our worker is threaded to prevent UI freeze
        ThreadPool.QueueUserWorkItem(Sub(state) PurgeMapCacheWorker(cacheDir, activeDatabasePath, mapCtrl))
    End Sub

    Private Sub PurgeMapCacheWorker(ByVal cacheDir As String, ByVal activeDatabasePath As String, ByVal mapControl As GMap.NET.WindowsForms.GMapControl)
        ' Worker runs on background thread, so we must do database deletion/cleanup and THEN marshall back to
        ' the UI thread via BeginInvoke to do activities like clear memory cache, update textbox, etc.
        Dim tileCount As Integer = 0, compacted As Boolean = False
        Dim deletedFileCount As Integer = 0, failedFileCount As Integer = 0
        Dim failureMessage As String = Nothing

        Try
            ' The cutoff is one day in the future, so every stored tile is older than it and all
            ' of them are deleted. The return value is the count shown to the user.
            tileCount = GMaps.Instance.PrimaryCache.DeleteOlderThan(DateTime.Now.AddDays(1), Nothing)
            ' Clearing memory stops tiles that were just deleted from being served out of RAM.
            GMaps.Instance.MemoryCache.Clear()
            ' False means the tiles are gone but the file was not shrunk. The purge still goes on,
            ' and the user is told in the final message.
            compacted = GMaps.Instance.OptimizeMapDb(Nothing)
            If Not compacted Then
                functions.Log("Options: map cache compaction did not complete; tiles were deleted but the file was not shrunk.")
            End If

            ' Resolved to a full path so it can be compared with FileInfo.FullName. The comparison
            ' ignores case because Windows paths do.
            Dim activePath As String = IO.Path.GetFullPath(activeDatabasePath)
            For Each file As IO.FileInfo In New IO.DirectoryInfo(cacheDir).GetFiles("*.gmdb", IO.SearchOption.AllDirectories)
                If String.Equals(file.FullName, activePath, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                ' Each file is deleted on its own, so one locked file is counted and logged
                ' without stopping the rest.
                Try
                    file.Delete()
                    deletedFileCount += 1
                Catch fileEx As Exception
                    failedFileCount += 1
                    functions.Log("Options: could not delete map cache file " & file.FullName & ": " & fileEx.Message)
                End Try
            Next
        Catch ex As Exception
            ' Any earlier failure ends the work here. The counts gathered so far are still passed
            ' on, and the message makes the final dialog report an error.
            failureMessage = ex.Message
            functions.Log("Options: map cache purge failed: " & ex.Message)
        End Try

        ' Marshall all output to the UI thread. If the UI is not available, oh well.
        Try
            ' Reloading on the map control's own thread refetches the now-missing tiles. The
            ' disposed and handle checks avoid BeginInvoke on a control that has been closed.
            If mapControl IsNot Nothing AndAlso Not mapControl.IsDisposed AndAlso mapControl.IsHandleCreated Then
                mapControl.BeginInvoke(New Action(AddressOf mapControl.ReloadMap))
            End If
            ' If the dialog was closed during the purge, no result is shown. Any error from a
            ' close racing these checks is caught and logged below.
            If Not IsDisposed AndAlso IsHandleCreated Then
                BeginInvoke(New Action(Sub() FinishPurgeMapCache(cacheDir, tileCount, compacted, deletedFileCount, failedFileCount, failureMessage)))
            End If
        Catch ex As Exception
            functions.Log("Options: could not report map cache purge result: " & ex.Message)
        End Try
    End Sub

    Private Sub FinishPurgeMapCache(ByVal cacheDir As String, ByVal tilesDeleted As Integer, ByVal isCompacted As Boolean,
                                    ByVal filesDeleted As Integer, ByVal filesSkipped As Integer, ByVal errorMessage As String)
        ' Undoes the busy state set in btnPurgeCache_Click. This runs before any message so the
        ' form is usable again even on failure.
        UseWaitCursor = False
        btnPurgeCache.Enabled = True

        ' Display the cache size
        Dim sizeInBytes As Double = 0
        Dim fileCount As Integer = 0
        Try
            Dim dirInfo As New IO.DirectoryInfo(cacheDir)
            ' Adds up every .gmdb file under the cache folder, including ones left after failed
            ' deletes. For example, 3145728 bytes shows as "3".
            For Each yy As IO.FileInfo In dirInfo.GetFiles("*.gmdb", IO.SearchOption.AllDirectories)
                sizeInBytes += yy.Length
                fileCount += 1
            Next
        Catch outerEx As Exception
            ' If the folder cannot be read, the size stays 0 and the purge result is still
            ' reported.
            functions.Log("Options: could not read map cache size: " & outerEx.Message)
        End Try

        cacheSizeTextBox.Text = (sizeInBytes / BytesPerMegabyte).ToString()

        ' On failure only the error is shown and the tile and file counts are not reported.
        If errorMessage IsNot Nothing Then
            MessageBox.Show("The map cache could not be purged: " & errorMessage, "Purge Cache",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim message As String = String.Format("Map cache purged. {0} tile(s) deleted.", tilesDeleted)
        If filesDeleted > 0 Then
            message &= String.Format(" {0} unused cache file(s) removed.", filesDeleted)
        End If
        Dim icon As MessageBoxIcon = MessageBoxIcon.Information
        ' The icon becomes a warning if either compaction failed or some files could not be
        ' deleted. Both notes can appear in the same message.
        If Not isCompacted Then
            message &= Environment.NewLine & Environment.NewLine &
                "The cache file could not be compacted right now, so its size on disk may not shrink until the next purge."
            icon = MessageBoxIcon.Warning
        End If
        If filesSkipped > 0 Then
            message &= Environment.NewLine & Environment.NewLine & String.Format("{0} unused cache file(s) could not be deleted.", filesSkipped)
            icon = MessageBoxIcon.Warning
        End If
        MessageBox.Show(message, "Purge Cache", MessageBoxButtons.OK, icon)
    End Sub

#End Region

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' The colour dialog starts at the current swatch colour, and Cancel leaves the swatch
        ' unchanged. The three colour handlers each pair one picker button with one swatch: 5 with
        ' 4, 6 with 7, 8 with 9.
        ColorDialog1.Color = Button4.BackColor
        If ColorDialog1.ShowDialog() = DialogResult.OK Then
            Button4.BackColor = ColorDialog1.Color
        End If
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        ColorDialog1.Color = Button7.BackColor
        If ColorDialog1.ShowDialog() = DialogResult.OK Then
            Button7.BackColor = ColorDialog1.Color
        End If
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        ColorDialog1.Color = Button9.BackColor
        If ColorDialog1.ShowDialog() = DialogResult.OK Then
            Button9.BackColor = ColorDialog1.Color
        End If
    End Sub

    Friend Shared Function ParseCallsign(ByVal fullCallsign As String, ByRef baseCallsign As String, ByRef ssid As String, ByVal requiresAx25Ssid As Boolean) As Boolean
        ' Both outputs are cleared first. On a rejected SSID, however, baseCallsign has already
        ' been filled in, so callers must check the return value.
        baseCallsign = String.Empty
        ssid = String.Empty

        If String.IsNullOrWhiteSpace(fullCallsign) Then
            Return False
        End If

        ' Trims, turns Ø into zero, uppercases and splits on hyphens. "w1aw-9" gives "W1AW" and
        ' "9", while "A-B-C" gives three parts and is rejected.
        Dim callsignParts As String() = fullCallsign.Trim().Replace("Ø", "0").ToUpperInvariant().Split("-"c)
        If callsignParts.Length > 2 Then
            Return False
        End If

        ' A leading hyphen leaves an empty base, as in "-5", which is rejected.
        If String.IsNullOrEmpty(callsignParts(0)) Then
            Return False
        End If

        baseCallsign = callsignParts(0)

        ' If an SSID is present, validate it
        ' "0" is always valid and is coerced to an empty string.
        If callsignParts.Length = 2 Then
            Dim suppliedSsid As String = callsignParts(1)
            ' A trailing hyphen with no SSID, as in "W1AW-", is rejected.
            If String.IsNullOrEmpty(suppliedSsid) Then
                Return False
            ElseIf suppliedSsid = "0" Then
                ssid = String.Empty
                Return True
            End If

            If requiresAx25Ssid Then
                ' AX.25 SSIDs must be an integer between 1 and 15
                Dim ssidNumber As Integer
                ' With AX.25 rules, "W1AW-15" passes, while "W1AW-16" and "W1AW-AB" fail.
                If Not Integer.TryParse(suppliedSsid, ssidNumber) Then
                    Return False
                End If
                If ssidNumber < 1 OrElse ssidNumber > 15 Then
                    Return False
                End If
            Else
                ' Non-AX.25 SSIDs accept 1 or 2 alphanumeric characters
                If Not Regex.IsMatch(suppliedSsid, "^[A-Z0-9]{1,2}$") Then
                    Return False
                End If
            End If
            ' The SSID is kept exactly as typed, not rebuilt from the parsed number.
            ssid = suppliedSsid
        End If

        ' A callsign with no hyphen is valid with an empty SSID.
        Return True
    End Function

    Private Sub TrackBarAnimInterval_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBarAnimInterval.ValueChanged
        ' Shows the animation interval in milliseconds as the slider moves.
        Label126.Text = TrackBarAnimInterval.Value.ToString() & " ms"
    End Sub

    Friend Shared Function TncSupportsExtendedSsid(ByVal tncTypeName As String) As Boolean
        ' Only a TNC type named "LoRa APRS TNC2" returns True, ignoring case. Any other name,
        ' including Nothing, returns False.
        Return Array.Exists({"LoRa APRS TNC2"}, Function(name) String.Equals(name, tncTypeName, System.StringComparison.OrdinalIgnoreCase))
    End Function

    ' Validate path characters
    Friend Shared Function IsValidPathCharacters(ByVal path As String) As Boolean
        ' Accepts only uppercase letters, digits, commas and hyphens, so lowercase input fails
        ' unless the caller uppercases it first. An empty string matches because of the star, and
        ' Nothing makes Regex.IsMatch throw ArgumentNullException.
        Return Regex.IsMatch(path, "^[A-Z0-9,\-]*$")
    End Function


    Private Sub LinkLabel2_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Try
            ' As with the other links, launch errors are ignored so the dialog stays open.
            Process.Start("https://carto.com/basemaps/apikey/")
        Catch ex As Exception
        End Try

    End Sub

    Private Sub AnsrvrEnabledCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AnsrvrEnabledCheckBox.CheckedChanged
        ' The group auto pop-up option only matters while the service is enabled, so it is greyed
        ' out otherwise. Its ticked state is kept.
        AnsrvrGroupAutoPopUpCheckBox.Enabled = AnsrvrEnabledCheckBox.Checked
    End Sub

    Private Sub ThreadLayoutRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ThreadLayoutRadioButton.CheckedChanged
        ' The thread auto pop-up option is only available while the thread layout is selected.
        ThreadAutoPopUpCheckBox.Enabled = ThreadLayoutRadioButton.Checked
    End Sub


End Class
