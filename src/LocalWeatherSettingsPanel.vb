Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' All settings for the local weather station: the WXNOW.TXT file your weather
''' software writes, and how PinPoint plots and carries the station's readings.
''' 
''' The controls are built once, in code, and then kept sized to the font. The
''' layout stays suspended while it is built and is laid out again each time the
''' size or the font changes.
''' </summary>
Public Class LocalWeatherSettingsPanel
    Inherits UserControl

    ' how often the file on screen is re-read, so that broken settings (the wrong
    ' path, for instance) show what is wrong without any need to save or restart
    Private Const PreviewIntervalMilliseconds As Integer = 3000

    ' the reading is given room for this many lines
    Private Const PreviewLines As Integer = 4

    Private Const MinimumWidthInLines As Integer = 14
    Private Const OuterPadding As Integer = 8

    ' the SSID used when PinPoint suggests a call sign for the weather station
    Private Const DefaultStationSsid As String = "-13"

    Private Shared ReadOnly CallsignPattern As New Regex("^[A-Z0-9]{3,7}(-[A-Z0-9]{1,2})?$", RegexOptions.CultureInvariant)

    ' the panel's controls; they are sized from the font
    Private ReadOnly _enabledBox As New CheckBox()
    Private ReadOnly _details As New TableLayoutPanel()
    Private ReadOnly _pathBox As New TextBox()
    Private ReadOnly _browseButton As New Button()
    Private ReadOnly _previewLabel As New Label()
    Private ReadOnly _staleUpDown As New NumericUpDown()
    Private ReadOnly _keepUpDown As New NumericUpDown()
    Private ReadOnly _showOnMapBox As New CheckBox()
    Private ReadOnly _ownRadio As New RadioButton()
    Private ReadOnly _separateRadio As New RadioButton()
    Private ReadOnly _stationPanel As New TableLayoutPanel()
    Private ReadOnly _callsignBox As New TextBox()
    Private ReadOnly _overlayBox As New TextBox()
    Private ReadOnly _latitudeBox As New TextBox()
    Private ReadOnly _longitudeBox As New TextBox()
    Private ReadOnly _myPositionButton As New Button()
    Private ReadOnly _previewTimer As New Timer()
    Private _isReadingPreview As Boolean

    Private ReadOnly _header As New SettingsSectionHeader("Local Weather Station")

    ' the latest reading taken from the file on screen, kept for FillSendContext
    Private _previewReading As LocalWeatherReading

    Private ReadOnly _rows As New List(Of FlowLayoutPanel)
    Private ReadOnly _containers As New List(Of Control)
    Private _isBuilt As Boolean

    ''' <summary>
    ''' the build runs with the whole panel's layout suspended, and _isBuilt is set before the
    ''' containers are resumed so that the first FitToFont call below, and any size or font
    ''' change from then on, can size the controls; the timer gets its handler here but is only
    ''' started by LoadSettings.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        SuspendLayout()
        BuildLayout()
        _isBuilt = True
        ResumeContainers()
        ResumeLayout(True)
        FitToFont()

        _previewTimer.Interval = PreviewIntervalMilliseconds
        AddHandler _previewTimer.Tick, Sub() RefreshPreview()
    End Sub

    ''' <summary>
    ''' builds the control tree once: root holds the header, the enable box and _details, and
    ''' _details holds the path row, the reading, the two number rows, the plotting choices and
    ''' _stationPanel; root, _details and _stationPanel are each suspended until the build is
    ''' done.
    ''' </summary>
    Private Sub BuildLayout()
        Dim root = NewStack()
        root.Dock = DockStyle.Top
        root.Padding = New Padding(OuterPadding, OuterPadding, OuterPadding, 0)
        SuspendUntilBuilt(root)
        SuspendUntilBuilt(_details)
        SuspendUntilBuilt(_stationPanel)

        root.Controls.Add(_header)

        _enabledBox.Text = "Enable WXNOW.TXT weather station integration"
        _enabledBox.AutoSize = True
        AddHandler _enabledBox.CheckedChanged, Sub() UpdateEnabledStates()
        root.Controls.Add(_enabledBox)

        _details.AutoSize = True
        _details.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _details.ColumnCount = 1
        _details.Margin = New Padding(0)
        ' everything below the enable box goes into _details, so UpdateEnabledStates can
        ' switch it all off by disabling that one container.
        root.Controls.Add(_details)

        ' which file to read, and a live reading of what is in it
        AddHandler _pathBox.TextChanged, Sub() RefreshPreview()
        _browseButton.Text = "Select WX File"
        _browseButton.AutoSize = True
        AddHandler _browseButton.Click, AddressOf OnBrowseClick
        ' NewRow registers each row it makes, so SizeToFont can cap its width and
        ' ResumeContainers can lay it out.
        _details.Controls.Add(NewRow(_pathBox, _browseButton))

        _previewLabel.AutoSize = True
        ' with mnemonics off, an ampersand in a file name or a reading is shown as it is
        ' instead of being turned into an underlined access key.
        _previewLabel.UseMnemonic = False
        _previewLabel.Margin = New Padding(3, 0, 0, 2)
        _details.Controls.Add(_previewLabel)

        ' when the file counts as out of date, and how long the readings are kept
        ConfigureNumeric(_staleUpDown, 1, 1440)
        _details.Controls.Add(NewRow(NewText("Consider file out of date after"), _staleUpDown, NewText("minutes")))
        ConfigureNumeric(_keepUpDown, 1, 3650)
        _details.Controls.Add(NewRow(NewText("Keep readings for"), _keepUpDown, NewText("days")))

        ' how the station is plotted and carried
        _showOnMapBox.Text = "Show my weather station on my local map"
        _showOnMapBox.AutoSize = True
        _details.Controls.Add(_showOnMapBox)
        _ownRadio.Text = "Treat as part of my station"
        _ownRadio.AutoSize = True
        _separateRadio.Text = "Treat as a separate weather station"
        _separateRadio.AutoSize = True
        ' only the separate-station choice needs a handler, because checking either radio
        ' button unchecks the other, so this one fires on every switch between them.
        AddHandler _separateRadio.CheckedChanged, Sub() UpdateEnabledStates()
        _details.Controls.Add(_ownRadio)
        _details.Controls.Add(_separateRadio)

        _stationPanel.AutoSize = True
        _stationPanel.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _stationPanel.ColumnCount = 1
        ' _stationPanel sits inside _details, so its fields are disabled whenever the
        ' integration is off, whichever radio button is checked.
        _details.Controls.Add(_stationPanel)

        ' typed letters are turned into capitals, which is what the A to Z ranges in
        ' CallsignPattern expect.
        _callsignBox.CharacterCasing = CharacterCasing.Upper
        _callsignBox.MaxLength = 9
        _overlayBox.CharacterCasing = CharacterCasing.Upper
        _overlayBox.MaxLength = 1
        _stationPanel.Controls.Add(NewRow(NewText("Call sign"), _callsignBox, NewText("Symbol overlay (optional)"), _overlayBox))
        _myPositionButton.Text = "Use my position"
        _myPositionButton.AutoSize = True
        AddHandler _myPositionButton.Click, AddressOf OnMyPositionClick
        _stationPanel.Controls.Add(NewRow(NewText("Latitude"), _latitudeBox, NewText("Longitude"), _longitudeBox, _myPositionButton))

        Controls.Add(root)
    End Sub

    ' a container isn't laid out while it is still being filled; every
    ' container is resumed once the build is done
    Private Sub SuspendUntilBuilt(container As Control)
        ' the container is remembered in _containers so that FitToFont can suspend it again
        ' later and ResumeContainers can resume it.
        _containers.Add(container)
        container.SuspendLayout()
    End Sub

    ''' <summary>
    ''' walks _containers from last to first; rows are added after root, _details and
    ''' _stationPanel, so every row is resumed and laid out before the panels that hold it, and
    ''' root comes last, by which time the sizes of the controls inside it are known.
    ''' </summary>
    Private Sub ResumeContainers()
        For i = _containers.Count - 1 To 0 Step -1
            _containers(i).ResumeLayout(False)
            _containers(i).PerformLayout()
        Next
    End Sub

    ' the panel is resized to fill the window and the font may change; either
    ' way it is sized from its own line height again
    Private Sub FitToFont()
        ' OnSizeChanged and OnFontChanged can be raised while the constructor is still
        ' building, before every control exists; nothing is sized until the build is done.
        If Not _isBuilt Then
            Return
        End If

        For Each container As Control In _containers
            container.SuspendLayout()
        Next

        SizeToFont()

        ResumeContainers()
    End Sub

    ''' <summary>
    ''' every size is derived from Font.Height; for example, with a line height of 15 and a
    ''' client width of 500, fillWidth is 500 - 16 - 6 = 478, and it never drops below the
    ''' minimum of 15 * 14 = 210.
    ''' </summary>
    Private Sub SizeToFont()
        Dim lineHeight As Integer = Font.Height
        Dim minimumWidth As Integer = lineHeight * MinimumWidthInLines
        Dim fillWidth As Integer = Math.Max(minimumWidth, ClientSize.Width - (2 * OuterPadding) - 6)

        _header.FitTo(fillWidth, lineHeight)

        ' the browse button is given room for its text plus one line height, so it keeps its
        ' text on one line when the font grows.
        _browseButton.MinimumSize = New Size(TextWidthOf(_browseButton.Text) + lineHeight, 0)
        ' the path box takes what is left of the line once the button and 16 pixels are taken
        ' off, but never less than six line heights; at 478 with a 100-pixel button that is
        ' 362.
        _pathBox.Width = Math.Max(lineHeight * 6, fillWidth - Math.Max(_browseButton.Width, _browseButton.MinimumSize.Width) - 16)
        _previewLabel.MaximumSize = New Size(fillWidth, 0)
        ' a fixed height of four lines keeps the rows below still while the reading changes
        ' between one line and several.
        _previewLabel.MinimumSize = New Size(fillWidth, lineHeight * PreviewLines)

        For Each lead In New ButtonBase() {_enabledBox, _showOnMapBox, _ownRadio, _separateRadio}
            ' a maximum width with a height of 0 lets the auto-sized text wrap inside the
            ' panel instead of running past its right edge.
            lead.MaximumSize = New Size(fillWidth, 0)
        Next
        For Each row In _rows
            row.MaximumSize = New Size(fillWidth, 0)
        Next
        ' the call sign and position rows are indented by one line height under the radio
        ' buttons.
        _stationPanel.Margin = New Padding(lineHeight, 0, 0, 0)

        ' the number boxes are sized from sample text rather than fixed pixels, so they fit
        ' five digits plus the spin buttons at any font.
        _staleUpDown.Width = TextWidthOf("00000") + lineHeight
        _keepUpDown.Width = _staleUpDown.Width
        _callsignBox.Width = TextWidthOf("WWWWWW-00")
        _overlayBox.Width = TextWidthOf("WW")
        ' sized for the longest value expected, a sign, three whole degrees and the five
        ' decimals that LoadSettings and OnMyPositionClick write.
        _latitudeBox.Width = TextWidthOf("-000.00000") + 6
        _longitudeBox.Width = _latitudeBox.Width
    End Sub

    Private Function TextWidthOf(sample As String) As Integer
        ' TextRenderer measures the text as it will be drawn on the controls, in the panel's
        ' own font.
        Return TextRenderer.MeasureText(sample, Font).Width
    End Function

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        FitToFont()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        FitToFont()
    End Sub

    Private Shared Function NewStack() As TableLayoutPanel
        Return New TableLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1
        }
    End Function

    Private Function NewText(text As String) As Label
        Return New Label() With {.Text = text, .AutoSize = True, .UseMnemonic = False, .Anchor = AnchorStyles.Left}
    End Function

    ''' <summary>
    ''' every control in the row is anchored to the left, so that labels and boxes of different
    ''' heights line up along one line; the row is registered in _rows and _containers.
    ''' </summary>
    Private Function NewRow(ParamArray controls As Control()) As FlowLayoutPanel
        Dim row As New FlowLayoutPanel() With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True,
            .Margin = New Padding(0)
        }
        For Each control In controls
            control.Anchor = AnchorStyles.Left
            row.Controls.Add(control)
        Next
        _rows.Add(row)
        _containers.Add(row)
        Return row
    End Function

    Private Sub ConfigureNumeric(box As NumericUpDown, minimum As Integer, maximum As Integer)
        box.Minimum = minimum
        box.Maximum = maximum
    End Sub

    ''' <summary>
    ''' called from the enable box, from the separate-station button and from LoadSettings; it
    ''' also refreshes the reading, which clears the reading as soon as the integration is
    ''' switched off.
    ''' </summary>
    Private Sub UpdateEnabledStates()
        _details.Enabled = _enabledBox.Checked
        _stationPanel.Enabled = _separateRadio.Checked
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' fills the controls from the saved settings; setting the text and check boxes here raises
    ''' their handlers, and UpdateEnabledStates runs once more at the end because CheckedChanged
    ''' does not fire when the value loaded is the one already shown.
    ''' </summary>
    Public Sub LoadSettings()
        _enabledBox.Checked = My.Settings.wxStationEnabled
        _pathBox.Text = My.Settings.wxStationFilePath
        ' the stored numbers are clamped into the up-down ranges, because a NumericUpDown
        ' throws when Value is outside Minimum and Maximum; a stored 0 minutes becomes 1, and
        ' 5000 days becomes 3650.
        _staleUpDown.Value = Math.Max(_staleUpDown.Minimum, Math.Min(_staleUpDown.Maximum, CDec(My.Settings.wxStationStaleMinutes)))
        _keepUpDown.Value = Math.Max(_keepUpDown.Minimum, Math.Min(_keepUpDown.Maximum, CDec(My.Settings.wxStationKeepDays)))
        _showOnMapBox.Checked = My.Settings.wxStationShowOnMap
        _separateRadio.Checked = My.Settings.wxStationSeparate
        _ownRadio.Checked = Not My.Settings.wxStationSeparate
        ' an empty saved call sign is replaced with the suggested one, which may itself be
        ' empty.
        _callsignBox.Text = If(My.Settings.wxStationCallsign <> String.Empty, My.Settings.wxStationCallsign, GetDefaultCallsign())
        _overlayBox.Text = My.Settings.wxStationSymbolOverlay
        ' a stored position of exactly 0, 0 is taken to mean that no position was saved, so
        ' both boxes are left empty instead of showing zeros.
        Dim hasPosition As Boolean = (My.Settings.wxStationLatitude <> 0 OrElse My.Settings.wxStationLongitude <> 0)
        _latitudeBox.Text = If(hasPosition, My.Settings.wxStationLatitude.ToString("0.00000", CultureInfo.CurrentCulture), String.Empty)
        _longitudeBox.Text = If(hasPosition, My.Settings.wxStationLongitude.ToString("0.00000", CultureInfo.CurrentCulture), String.Empty)
        UpdateEnabledStates()
        ' the reading is re-read every three seconds from here on; until LoadSettings is
        ' called, the reading is only read when the path text or the enable state changes.
        _previewTimer.Start()
    End Sub

    ' returns True when everything is in order; otherwise a message, and the
    ' control that the message is about
    Public Function ValidateSettings(ByRef message As String, ByRef invalidControl As Control) As Boolean
        message = String.Empty
        invalidControl = Nothing

        ' with the integration switched off nothing else is checked, so a half-filled form can
        ' still be saved.
        If Not _enabledBox.Checked Then
            Return True
        End If

        If _pathBox.Text.Trim() = String.Empty Then
            message = "Choose the WXNOW.TXT file your weather software writes, or switch the local weather station off."
            invalidControl = _pathBox
            Return False
        End If

        ' the call sign, overlay and position are only checked for a separate station; the
        ' checks run in screen order and the first one that fails is the one reported.
        If _separateRadio.Checked Then
            ' a slashed zero typed or pasted into the box is changed to the digit 0 before the
            ' pattern is matched, so "ABØ" counts as "AB0".
            Dim callsign As String = _callsignBox.Text.Trim().Replace("Ø", "0")
            Dim overlay As String = _overlayBox.Text.Trim()
            If overlay <> String.Empty AndAlso Not LocalWeatherMarker.IsValidOverlay(overlay) Then
                message = "The symbol overlay can only be a letter (A to Z) or a number (0 to 9). Leave it empty for the plain weather symbol."
                invalidControl = _overlayBox
                Return False
            End If
            ' the pattern takes three to seven capitals or digits, with an optional dash and
            ' one or two more; for example "XY1ABC-13" passes, and "XY1ABC-" and "XY" do not.
            If Not CallsignPattern.IsMatch(callsign) Then
                message = "Enter a call sign for the weather station, for example your own followed by -13."
                invalidControl = _callsignBox
                Return False
            End If
            ' both call signs are passed through BlocklistService.Normalize before they are
            ' compared.
            If BlocklistService.Normalize(callsign) = BlocklistService.Normalize(My.Settings.aprsMyCallsign) Then
                message = "The weather station needs a call sign that differs from yours, for example with a different number after the dash. Or choose ""Treat as part of my station""."
                invalidControl = _callsignBox
                Return False
            End If
            Dim latitude As Double = 0
            Dim longitude As Double = 0
            If Not TryReadDegrees(_latitudeBox.Text, 90, latitude) Then
                message = "Enter the weather station's latitude in decimal degrees (south is negative), or click ""Use my position""."
                invalidControl = _latitudeBox
                Return False
            End If
            If Not TryReadDegrees(_longitudeBox.Text, 180, longitude) Then
                message = "Enter the weather station's longitude in decimal degrees (west is negative), or click ""Use my position""."
                invalidControl = _longitudeBox
                Return False
            End If
            ' 0, 0 is refused here because LoadSettings reads that position back as no
            ' position at all.
            If latitude = 0 AndAlso longitude = 0 Then
                message = "Enter where the weather station is, or click ""Use my position""."
                invalidControl = _latitudeBox
                Return False
            End If
        End If

        ' every failed check returns early with a message, so reaching this line means that
        ' all the checks passed.
        Return message = String.Empty
    End Function

    ''' <summary>
    ''' writes the on-screen values as they stand; nothing here checks them, so ValidateSettings
    ''' is expected to run first.
    ''' </summary>
    Public Sub SaveSettings()
        My.Settings.wxStationEnabled = _enabledBox.Checked
        My.Settings.wxStationFilePath = _pathBox.Text.Trim()
        My.Settings.wxStationStaleMinutes = CInt(_staleUpDown.Value)
        My.Settings.wxStationKeepDays = CInt(_keepUpDown.Value)
        My.Settings.wxStationShowOnMap = _showOnMapBox.Checked
        My.Settings.wxStationSeparate = _separateRadio.Checked
        ' the call sign goes through the same slashed-zero change as in ValidateSettings, so
        ' what is saved is what was checked.
        My.Settings.wxStationCallsign = _callsignBox.Text.Trim().Replace("Ø", "0")
        My.Settings.wxStationSymbolOverlay = _overlayBox.Text.Trim()
        Dim latitude As Double = 0
        Dim longitude As Double = 0
        ' the position is only written when both boxes read as degrees within range; otherwise
        ' the saved position is left as it was, which happens for instance when the station is
        ' treated as part of your own and the boxes are empty.
        If TryReadDegrees(_latitudeBox.Text, 90, latitude) AndAlso TryReadDegrees(_longitudeBox.Text, 180, longitude) Then
            My.Settings.wxStationLatitude = latitude
            My.Settings.wxStationLongitude = longitude
        End If
    End Sub

    Public Shared Function GetSavedSettingsSignature() As String
        ' joins the ten saved weather values with "|", so two signatures taken before and
        ' after a save differ exactly when one of them changed; numbers and booleans are
        ' written as ToString gives them.
        Return String.Join("|", My.Settings.wxStationEnabled, My.Settings.wxStationFilePath, My.Settings.wxStationStaleMinutes,
            My.Settings.wxStationKeepDays, My.Settings.wxStationShowOnMap, My.Settings.wxStationSeparate,
            My.Settings.wxStationCallsign, My.Settings.wxStationSymbolOverlay, My.Settings.wxStationLatitude,
            My.Settings.wxStationLongitude)
    End Function

    ' the call sign to suggest, and start editing from, for the weather station:
    ' the operator's own base callsign with the usual weather station SSID
    Private Shared Function GetDefaultCallsign() As String
        ' for example, a base call sign of "XY1ABC" gives "XY1ABC-13"; an empty base or
        ' "NOCALL" gives an empty string, and ValidateSettings then asks for a call sign.
        Dim ownBase As String = BlocklistService.GetBaseCallsign(My.Settings.aprsMyCallsign)
        If ownBase <> String.Empty AndAlso ownBase <> "NOCALL" Then
            Return ownBase & DefaultStationSsid
        End If
        Return String.Empty
    End Function

    ' a position typed in degrees; it is read in the user's own number format
    ' first and then with a point as the decimal separator
    Private Shared Function TryReadDegrees(text As String, limit As Double, ByRef degrees As Double) As Boolean
        Dim trimmed As String = text.Trim()
        ' NumberStyles.Float allows a sign, a decimal point and an exponent, but no group
        ' separators; in a culture whose decimal separator is a comma, "52,5" is read on the
        ' first try and "52.5" fails it and is then read as 52.5 with the invariant culture.
        If Not Double.TryParse(trimmed, NumberStyles.Float, CultureInfo.CurrentCulture, degrees) AndAlso
                Not Double.TryParse(trimmed, NumberStyles.Float, CultureInfo.InvariantCulture, degrees) Then
            Return False
        End If
        ' the limit is inclusive, so 90 and -180 are accepted; empty text fails both parses
        ' and returns False.
        Return Math.Abs(degrees) <= limit
    End Function

    ' the settings on screen and the latest reading taken from the weather file
    Friend Sub FillSendContext(context As WeatherSendContext)
        ' takes the values from the controls rather than from My.Settings, so unsaved changes
        ' are included; Reading is Nothing when the integration is off, the path is empty, or
        ' the last read failed.
        context.IsWeatherEnabled = _enabledBox.Checked
        context.IsSeparateStation = _separateRadio.Checked
        context.WeatherCallsign = _callsignBox.Text.Trim().Replace("Ø", "0")
        context.Reading = _previewReading
    End Sub

    Private Sub OnBrowseClick(sender As Object, e As EventArgs)
        Try
            Using dialog As New OpenFileDialog()
                dialog.Title = "Select the weather file (usually WXNOW.TXT)"
                dialog.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
                dialog.FilterIndex = 1
                dialog.CheckFileExists = True

                Dim currentPath As String = _pathBox.Text.Trim()
                ' Path.GetDirectoryName throws on characters that are not allowed in a path,
                ' so such text is treated as having no folder.
                Dim currentFolder As String = If(currentPath = String.Empty OrElse currentPath.IndexOfAny(Path.GetInvalidPathChars()) >= 0, String.Empty, Path.GetDirectoryName(currentPath))
                ' when the current file's folder exists the dialog opens there with that file
                ' selected; otherwise it opens in its default folder with WXNOW.TXT as the
                ' suggested name.
                If Not String.IsNullOrEmpty(currentFolder) AndAlso Directory.Exists(currentFolder) Then
                    dialog.InitialDirectory = currentFolder
                    dialog.FileName = Path.GetFileName(currentPath)
                Else
                    dialog.FileName = "WXNOW.TXT"
                End If

                ' the form is passed as the owner so the dialog stays on top of the settings
                ' window; CheckFileExists means only an existing file can be returned, and
                ' setting the text raises TextChanged, which reads the new file at once.
                If dialog.ShowDialog(FindForm()) = DialogResult.OK Then
                    ' the file is read where it is; PinPoint never copies or
                    ' moves it, so weather software of any kind can keep on
                    ' writing to it
                    _pathBox.Text = dialog.FileName
                End If
            End Using
        Catch ex As Exception
            ' a failure is logged and shown to the user, and the path box keeps whatever it
            ' had before.
            functions.Log("!!LocalWeatherSettingsPanel.OnBrowseClick: " & ex.Message)
            MessageBox.Show(FindForm(), "The file could not be chosen: " & ex.Message, "Local Weather Station", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub OnMyPositionClick(sender As Object, e As EventArgs)
        ' a position of 0, 0 is taken to mean that your own position isn't known yet, the same
        ' rule ValidateSettings uses for the station's position.
        If Main._myLatitude = 0 AndAlso Main._myLongitude = 0 Then
            MessageBox.Show(FindForm(), "PinPoint doesn't know your position yet. Enter the latitude and longitude instead.", "Local Weather Station", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' written in the current culture with five decimals, so TryReadDegrees reads it back
        ' on its first parse.
        _latitudeBox.Text = Main._myLatitude.ToString("0.00000", CultureInfo.CurrentCulture)
        _longitudeBox.Text = Main._myLongitude.ToString("0.00000", CultureInfo.CurrentCulture)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' the timer is disposed only on an explicit dispose; the base class runs in
            ' Finally so its own cleanup happens even if disposing the timer throws.
            If disposing Then
                _previewTimer.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' reads the weather file the settings on screen point to, so what is
    ' provided can be checked before the settings are saved; the weather file
    ' is on a disk, that is slow work, so it is done on another thread and the
    ' screen is left free meanwhile
    Private Async Sub RefreshPreview()
        Try
            ' while a read is under way, further ticks and text changes are dropped, not
            ' queued; the next tick, at most three seconds later, reads the file again.
            If _isReadingPreview OrElse IsDisposed Then
                Return
            End If

            Dim path As String = _pathBox.Text.Trim()
            ' a switched-off integration or an empty path clears both the text and the kept
            ' reading, so FillSendContext then passes no reading on.
            If Not _enabledBox.Checked OrElse path = String.Empty Then
                _previewLabel.Text = String.Empty
                _previewReading = Nothing
                Return
            End If

            _isReadingPreview = True
            Dim failure As String = String.Empty
            Dim reading As LocalWeatherReading = Nothing
            Try
                ' ReadOnce runs on a thread-pool thread and the lambda stores its result and
                ' failure text in these locals; after the Await the code goes on on the UI
                ' thread, where it can change the label.
                Await Task.Run(Sub() reading = LocalWeatherService.ReadOnce(path, failure))
            Finally
                ' the flag is cleared in Finally so that a read which throws doesn't stop
                ' later reads; the exception itself goes on to the outer Catch and is logged.
                _isReadingPreview = False
            End Try

            ' the control may have been disposed during the read, and the path may have been
            ' edited; a result for a path that is no longer on screen is thrown away.
            If IsDisposed OrElse path <> _pathBox.Text.Trim() Then
                Return
            End If

            _previewReading = reading
            If reading Is Nothing Then
                _previewLabel.ForeColor = Color.Firebrick
                _previewLabel.Text = "Not usable: " & failure
            Else
                ' the age is compared with the minutes on screen, not the saved ones; with 10
                ' minutes set, a file written 12 minutes ago is out of date, and one written
                ' exactly 10 minutes ago is not.
                Dim outOfDate As Boolean = (DateTime.UtcNow - reading.FileModifiedUtc).TotalMinutes > CDbl(_staleUpDown.Value)
                _previewLabel.ForeColor = If(outOfDate, Color.DarkOrange, Color.DarkGreen)
                ' the first line gives the verdict and the local time the file was written,
                ' and the lines after it are the reading's own description, in metric or
                ' imperial units as Main._metric says.
                _previewLabel.Text = (If(outOfDate, "OUT OF DATE. ", "Good reading. ")) &
                    "File written " & reading.FileModifiedUtc.ToLocalTime().ToString("g") & Environment.NewLine &
                    String.Join(Environment.NewLine, reading.Describe(Main._metric))
            End If
        Catch ex As Exception
            ' any failure is only logged, so the label keeps showing the last result until a
            ' later read succeeds.
            functions.Log("!!LocalWeatherSettingsPanel.RefreshPreview: " & ex.Message)
        End Try
    End Sub

End Class
