''' <summary>
'''   The Send My Weather section of the Local Weather settings tab: the
'''   weather readings go out as APRS reports over the APRS-IS server or
'''   over the TNCs, every so often.
'''
'''   LoadSettings reads the saved choices and ValidateSettings and
'''   SaveSettings handle the settings page's Apply and OK. The panel keeps
'''   itself current while the page is showing: it is enabled with the
'''   weather station integration, enables or disables each choice as the
'''   conditions for it change, and explains in a status line what is
'''   holding sending back. The window must provide ContextProvider, a
'''   function that returns a WeatherSendContext of the live settings and
'''   TNCs.
''' </summary>
Public Class LocalWeatherTransmitPanel
    Inherits UserControl

    ''' <summary>
    ''' This is invoked on every refresh and every validation for a fresh snapshot. While it is
    ''' Nothing, RefreshState does nothing and ValidateSettings accepts everything.
    ''' </summary>
    Friend Property ContextProvider As Func(Of WeatherSendContext)

    ' Polling once a second keeps the section current with the live settings
    ' and the last report sent.
    Private Const RefreshIntervalMilliseconds As Integer = 1000

    ''' <summary>
    ''' Applied on the left, top and right of the section, which is why FitToFont subtracts it twice
    ''' from the width.
    ''' </summary>
    Private Const OuterPadding As Integer = 8
    Private Const MinimumSendMinutes As Integer = 5
    ''' <summary>
    ''' These are the bounds of the Send every box. LoadSettings clamps any saved value into this
    ''' range.
    ''' </summary>
    Private Const MaximumSendMinutes As Integer = 180

    ' The narrowest width the section shrinks to, as a count of font heights.
    Private Const MinimumWidthInLines As Integer = 14

    Private ReadOnly _header As New SettingsSectionHeader("Send My Weather")

    ' The Send box, the details beneath it that are enabled with it, each
    ' row of choices wrapping when the section is narrow, then the status
    ' line beneath.
    Private ReadOnly _sendBox As New CheckBox()
    Private ReadOnly _details As New FlowLayoutPanel()
    Private ReadOnly _viaRow As New FlowLayoutPanel()
    Private ReadOnly _aprsIsBox As New CheckBox()
    Private ReadOnly _tnc1Box As New CheckBox()
    Private ReadOnly _tnc2Box As New CheckBox()
    Private ReadOnly _everyRow As New FlowLayoutPanel()
    Private ReadOnly _minutesUpDown As New NumericUpDown()
    Private ReadOnly _commentRow As New FlowLayoutPanel()
    Private ReadOnly _commentBox As New TextBox()

    ''' <summary>
    ''' AutoSize is off so that FitToFont sets the status line's width and SizeStatus sets its
    ''' height.
    ''' </summary>
    Private ReadOnly _statusLabel As New Label()
    Private ReadOnly _statusToolTip As New ToolTip()
    ''' <summary>
    ''' A timer with a Tick event runs on the UI thread, so RefreshState can touch the controls
    ''' directly. Only LoadSettings starts it.
    ''' </summary>
    Private ReadOnly _refreshTimer As New Timer()

    ' Whether the controls exist.
    Private _isBuilt As Boolean

    Public Sub New()
        SuspendLayout()

        BuildLayout()

        ResumeLayout(True)

        ' This is set only after the layout is built, so size and font events raised during
        ' construction return early from FitToFont.
        _isBuilt = True
        ' This call is needed because any sizing events raised during construction were ignored.
        FitToFont()

        _refreshTimer.Interval = RefreshIntervalMilliseconds
        ' The handler is attached here, but the timer stays stopped until LoadSettings.
        AddHandler _refreshTimer.Tick, Sub(s As Object, e As EventArgs)
                                           RefreshState()
                                       End Sub
    End Sub

    ''' <summary>
    '''   Builds the controls of the section. FitToFont then sets the widths
    '''   that depend on the font and the size of the section.
    ''' </summary>
    Private Sub BuildLayout()
        ' Top-down with no wrapping stacks the three rows vertically.
        _details.FlowDirection = FlowDirection.TopDown
        _details.WrapContents = False
        _details.AutoSize = True
        _details.AutoSizeMode = AutoSizeMode.GrowAndShrink
        _details.Margin = New Padding(0)

        ' The whole section stacks from the top, padded from the edges.
        Dim section As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(OuterPadding, OuterPadding, OuterPadding, 0)
        }

        section.SuspendLayout()
        _details.SuspendLayout()

        section.Controls.Add(_header)

        _sendBox.Text = "Send my weather over APRS"
        _sendBox.AutoSize = True
        ' Ticking or unticking Send takes effect at once rather than on the next tick, enabling or
        ' disabling the details.
        AddHandler _sendBox.CheckedChanged, Sub(s As Object, e As EventArgs)
                                                RefreshState()
                                            End Sub
        section.Controls.Add(_sendBox)

        section.Controls.Add(_details)

        ' The two TNC boxes get no text here; RefreshState gives them the TNC labels.
        PrepareRow(_viaRow, NewText("Send via"), _aprsIsBox, _tnc1Box, _tnc2Box)
        _aprsIsBox.Text = "APRS-IS"
        For Each box As CheckBox In {_aprsIsBox, _tnc1Box, _tnc2Box}
            box.AutoSize = True
            ' With mnemonics off, an "&" in a TNC label shows as written.
            box.UseMnemonic = False
            AddHandler box.CheckedChanged, Sub(s As Object, e As EventArgs)
                                               RefreshState()
                                           End Sub
        Next
        _details.Controls.Add(_viaRow)

        _minutesUpDown.Minimum = MinimumSendMinutes
        _minutesUpDown.Maximum = MaximumSendMinutes
        PrepareRow(_everyRow, NewText("Send every"), _minutesUpDown, NewText("minutes"))
        _details.Controls.Add(_everyRow)

        ' The box cannot hold more than a report carries, so what the user types is what gets
        ' sent.
        _commentBox.MaxLength = WeatherReportEncoder.MaximumCommentLength
        AddHandler _commentBox.TextChanged, Sub(s As Object, e As EventArgs)
                                                RefreshState()
                                            End Sub
        PrepareRow(_commentRow, NewText("Comment (optional)"), _commentBox)
        _details.Controls.Add(_commentRow)

        ' The reasons sending is held back, wrapped to the width of the section;
        ' SizeStatus gives it its height.
        _statusLabel.AutoSize = False
        ' Overlong status text ends in an ellipsis, and the tooltip set in RefreshState carries
        ' the full text.
        _statusLabel.AutoEllipsis = True
        _statusLabel.UseMnemonic = False
        _statusLabel.ForeColor = Color.DimGray
        _statusLabel.Margin = New Padding(3, 2, 0, 0)
        section.Controls.Add(_statusLabel)

        _details.ResumeLayout(False)
        section.ResumeLayout(False)

        Controls.Add(section)
    End Sub

    ''' <summary>
    '''   Returns text to stand before a control, shown as written rather
    '''   than with a shortcut.
    ''' </summary>
    Private Shared Function NewText(ByVal text As String) As Label
        Return New Label() With {
            .Text = text,
            .AutoSize = True,
            .UseMnemonic = False,
            .Anchor = AnchorStyles.Left
        }
    End Function

    ''' <summary>
    '''   Prepares a row of controls to hang on its left edge and grow with
    '''   an enlarged font, the controls wrapping onto a second line rather
    '''   than be squeezed to the width of the section.
    ''' </summary>
    Private Shared Sub PrepareRow(ByVal row As FlowLayoutPanel, ByVal ParamArray controls As Control())
        row.SuspendLayout()
        row.AutoSize = True
        row.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Wrapping, together with the MaximumSize that FitToFont sets, moves controls onto a
        ' second line when the row is too narrow.
        row.WrapContents = True
        row.Margin = New Padding(0)
        For Each control As Control In controls
            control.Anchor = AnchorStyles.Left
            row.Controls.Add(control)
        Next
        row.ResumeLayout(False)
    End Sub

    ''' <summary>
    '''   Fits the controls to the font and the width of the section, never
    '''   narrower than the section's minimum width.
    ''' </summary>
    Private Sub FitToFont()
        If Not _isBuilt Then
            Return
        End If

        Dim lineHeight As Integer = Font.Height

        ' For example, a font height of 15 gives a minimum width of 210 pixels.
        Dim minimumWidth As Integer = lineHeight * MinimumWidthInLines

        ' The client width less the section's padding and a small margin.
        Dim sectionWidth As Integer = Math.Max(minimumWidth, ClientSize.Width - (OuterPadding * 2) - 6)
        ' For example, a client width of 400 at font height 15 gives 400 − 16 − 6 = 378. At a
        ' client width of 150 the 210 minimum wins, and the section is wider than the control.
        _header.FitTo(sectionWidth, lineHeight)

        ' Only the width is capped (height 0), so a row wraps instead of growing wider than the
        ' section.
        _viaRow.MaximumSize = New Size(sectionWidth, 0)
        _everyRow.MaximumSize = New Size(sectionWidth, 0)
        _commentRow.MaximumSize = New Size(sectionWidth, 0)
        ' Leaves room for four digits plus about one font height for the spin arrows.
        _minutesUpDown.Width = TextRenderer.MeasureText("0000", Font).Width + lineHeight

        ' The comment box takes what its row leaves beside its prompt, but
        ' never less than eight font heights.
        _commentBox.Width = Math.Max(lineHeight * 8, sectionWidth - TextRenderer.MeasureText("Comment (optional)", Font).Width - 20)

        _statusLabel.Width = sectionWidth
        ' The height is recalculated after the width is set.
        SizeStatus()
    End Sub

    ''' <summary>
    '''   Stretches the status line to the bottom of the control, and no
    '''   shorter than two lines of text.
    ''' </summary>
    Private Sub SizeStatus()
        ' For example, at font height 15 with a client height of 300 and the status line's top at
        ' 180, the height becomes max(30, 116) = 116.
        Dim height As Integer = Math.Max(Font.Height * 2, ClientSize.Height -
                                                          _statusLabel.Top - 4)
        ' Assigning only on a change avoids layout work on every one-second tick.
        If _statusLabel.Height <> height Then
            _statusLabel.Height = height
        End If
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        MyBase.OnSizeChanged(e)
        FitToFont()
    End Sub

    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        MyBase.OnFontChanged(e)
        ' Every width here derives from Font.Height, so a font change must refit everything.
        FitToFont()
    End Sub

    ''' <summary>
    '''   Brings the section's controls in line with the weather station,
    '''   the TNCs, and the weather in hand: enabled for the choices that can
    '''   be honored and disabled for the rest, and the status explaining
    '''   whatever holds sending back.
    ''' </summary>
    Private Sub RefreshState()
        ' Errors from the context provider or the main form are logged here, so a timer tick never
        ' throws.
        Try
            If IsDisposed OrElse ContextProvider Is Nothing Then
                Return
            End If

            ' A fresh context on every call means changes made elsewhere in the settings window
            ' show up within a second.
            Dim context As WeatherSendContext = ContextProvider.Invoke()
            Dim notes As New List(Of String)()

            ' The whole section is disabled while the weather station
            ' integration is off.
            Enabled = context.IsWeatherEnabled

            ' The details follow the Send box.
            _details.Enabled = _sendBox.Checked
            ' Disabling the box leaves its Checked state alone, so the saved choice survives until
            ' a passcode is entered.
            SetEnabled(_aprsIsBox, context.HasPasscode)
            If Not context.HasPasscode Then
                notes.Add("APRS-IS needs your passcode (APRS-IS tab).")
            End If

            For Each box As CheckBox In {_tnc1Box, _tnc2Box}
                ' Box 1 maps to TNC number 1 and box 2 to number 2.
                Dim tnc As WeatherSendTnc = GetTnc(context, If(box Is _tnc1Box, 1, 2))
                Dim isAvailable As Boolean = tnc IsNot Nothing AndAlso tnc.IsInUse
                If box.Visible <> isAvailable Then
                    ' The box is hidden when the TNC is missing or not in use. Visible is touched
                    ' only when it changes.
                    box.Visible = isAvailable
                End If

                If Not isAvailable Then
                    Continue For
                End If

                If box.Text <> tnc.Label Then
                    box.Text = tnc.Label
                End If

                ' These are the same rules ValidateSettings uses, so what is enabled here and what
                ' validation accepts stay in agreement.
                Dim reason As String = GetTncReason(context, tnc)
                SetEnabled(box, reason = String.Empty)
                If reason <> String.Empty Then
                    notes.Add(reason)
                End If
            Next

            Dim status As String
            ' With the integration off, this single message replaces every collected note.
            If Not context.IsWeatherEnabled Then
                status = "Enable the weather station integration to send its readings."
            ElseIf Not _sendBox.Checked Then
                ' With Send unticked, the notes are discarded and the status line stays blank.
                status = String.Empty
            Else
                ' Warn where the weather goes out as part of my station while
                ' my position beacons there are off.
                AddBeaconWarning(context, notes)

                ' Then the result of the last send, if any.
                If My.Forms.Main.LocalWeatherLastSentText <> String.Empty Then
                    ' The result of the last send is read from the main form.
                    notes.Add(My.Forms.Main.LocalWeatherLastSentText)
                End If
                If context.Reading Is Nothing Then
                    notes.Add("Nothing to send yet: there is no usable reading.")
                End If
                ' The notes appear one per line in this order: passcode, TNC reasons, beacon
                ' warning, last send, missing reading.
                status = String.Join(Environment.NewLine, notes)
            End If

            ' The tooltip is updated together with the text, so the full status is available
            ' whenever the ellipsis cuts it.
            If _statusLabel.Text <> status Then
                _statusLabel.Text = status
                _statusToolTip.SetToolTip(_statusLabel, status)
            End If
            ' This runs on every call, since the status line's top can move as the rows above it
            ' wrap.
            SizeStatus()
        Catch ex As Exception
            ' Failures are logged with the method's name, and the controls keep their last state.
            functions.Log("!!LocalWeatherTransmitPanel.RefreshState: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''   Enables or disables a control only when its state changes, so an
    '''   unchanged control is left untouched.
    ''' </summary>
    Private Shared Sub SetEnabled(ByVal control As Control, ByVal isEnabled As Boolean)
        If control.Enabled <> isEnabled Then
            control.Enabled = isEnabled
        End If
    End Sub

    ''' <summary>
    '''   Returns the TNC with the given number, or Nothing when there is none.
    ''' </summary>
    Private Shared Function GetTnc(ByVal context As WeatherSendContext, ByVal number As Integer) As WeatherSendTnc
        ' Returns the first TNC with that number, or Nothing when the list has none.
        Return context.Tncs.FirstOrDefault(Function(t) t.Number = number)
    End Function

    ''' <summary>
    '''   Returns the reason the given TNC cannot send the weather, the
    '''   empty string when it can.
    ''' </summary>
    Private Shared Function GetTncReason(ByVal context As WeatherSendContext, ByVal tnc As WeatherSendTnc) As String
        Return LocalWeatherSendRules.GetTncReason(
                context.IsSeparateStation,
                tnc.IsKiss,
                tnc.IsLoRa,
                tnc.IsReceiveOnly,
                tnc.Label,
                context.WeatherCallsign)
    End Function

    ''' <summary>
    '''   Adds a warning naming each place the weather is set to be sent as
    '''   part of my station while my position beacons there are off.
    ''' </summary>
    Private Sub AddBeaconWarning(ByVal context As WeatherSendContext, ByVal notes As List(Of String))
        ' A separate weather station is exempt from this warning, which covers only weather sent
        ' as part of my station.
        If context.IsSeparateStation Then
            Return
        End If

        Dim hidden As New List(Of String)()
        ' APRS-IS is named only when it is ticked, has a passcode, and its beacon is off.
        If _aprsIsBox.Checked AndAlso context.HasPasscode AndAlso Not context.IsAprsIsBeaconOn Then
            hidden.Add("APRS-IS")
        End If
        For Each box As CheckBox In {_tnc1Box, _tnc2Box}
            Dim tnc As WeatherSendTnc = GetTnc(context, If(box Is _tnc1Box, 1, 2))
            ' A TNC is named only when it is in use, its box is ticked, and its beacons are off.
            If tnc IsNot Nothing AndAlso tnc.IsInUse AndAlso box.Checked AndAlso Not tnc.IsBeaconOn Then
                hidden.Add(tnc.Label)
            End If
        Next
        If hidden.Count > 0 Then
            ' For example: "Position beacons are off for APRS-IS and TNC 1, so others there won't
            ' know where the weather is."
            notes.Add("Position beacons are off for " & String.Join(" and ", hidden) & ", so others there won't know where the weather is.")
        End If
    End Sub

    Public Sub LoadSettings()
        ' Setting Checked raises CheckedChanged, which calls RefreshState. Those calls do nothing
        ' until ContextProvider is set.
        _sendBox.Checked = My.Settings.wxStationSend
        _aprsIsBox.Checked = My.Settings.wxStationSendAprsIs
        _tnc1Box.Checked = My.Settings.wxStationSendTnc1
        _tnc2Box.Checked = My.Settings.wxStationSendTnc2

        ' A saved value out of range is bent to the range of the Send every box
        ' rather than refusing to open the tab.
        _minutesUpDown.Value = Math.Max(MinimumSendMinutes, Math.Min(MaximumSendMinutes, My.Settings.wxStationSendMinutes))

        ' The saved comment was cleaned when it was stored, so it fits the box's MaxLength.
        _commentBox.Text = My.Settings.wxStationSendComment

        ' Show the current state and keep it current while the page is open.
        RefreshState()
        ' The timer starts after the first refresh, so the status is right immediately and then
        ' kept current every second until the panel is disposed.
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    '''   Checks on OK or Apply that, when the weather is set to be sent,
    '''   at least one chosen way can send it.
    ''' </summary>
    Public Function ValidateSettings(ByRef message As String, ByRef invalidControl As Control) As Boolean
        message = String.Empty
        ' Both outputs are cleared first, so a True result never carries an old message.
        invalidControl = Nothing

        If ContextProvider Is Nothing Then
            Return True
        End If
        Dim context As WeatherSendContext = ContextProvider.Invoke()

        ' With the weather off or Send unticked, the other choices may be left half-set.
        If Not context.IsWeatherEnabled OrElse Not _sendBox.Checked Then
            Return True
        End If

        ' APRS-IS counts only when it is ticked and a passcode exists.
        Dim canSend As Boolean = _aprsIsBox.Checked AndAlso context.HasPasscode
        Dim reasons As New List(Of String)()
        For Each box As CheckBox In {_tnc1Box, _tnc2Box}
            Dim tnc As WeatherSendTnc = GetTnc(context, If(box Is _tnc1Box, 1, 2))
            ' TNCs that are missing, unused or unticked neither count toward sending nor add
            ' reasons.
            If tnc Is Nothing OrElse Not tnc.IsInUse OrElse Not box.Checked Then
                Continue For
            End If
            Dim reason As String = GetTncReason(context, tnc)
            If reason = String.Empty Then
                canSend = True
            Else
                reasons.Add(reason)
            End If
        Next
        If canSend Then
            Return True
        End If

        ' For example, with a separate station and a text-mode TNC 1 ticked, the message lists
        ' that TNC's reason and also offers "Treat as part of my station".
        message = "Your weather is set to be sent, but nothing chosen under " & Chr(34) & "Send via" & Chr(34) & " can send it." & vbCrLf & vbCrLf &
                  If(reasons.Count > 0, String.Join(vbCrLf, reasons) & vbCrLf & vbCrLf, String.Empty) &
                  "Choose APRS-IS or another TNC" & If(context.IsSeparateStation, ", or choose " &
                  Chr(34) & "Treat as part of my station" & Chr(34), String.Empty) & ", or untick " & Chr(34) & "Send my weather over APRS" & Chr(34) & "."
        ' The Send box is handed back to the caller together with the message.
        invalidControl = _sendBox
        Return False
    End Function

    Public Sub SaveSettings()
        My.Settings.wxStationSend = _sendBox.Checked
        My.Settings.wxStationSendAprsIs = _aprsIsBox.Checked
        My.Settings.wxStationSendTnc1 = _tnc1Box.Checked
        My.Settings.wxStationSendTnc2 = _tnc2Box.Checked
        ' The Decimal value always lies between 5 and 180, so it converts to Integer without loss.
        My.Settings.wxStationSendMinutes = CInt(_minutesUpDown.Value)

        ' The comment is stored cleaned, as it will be sent.
        My.Settings.wxStationSendComment = WeatherReportEncoder.CleanComment(_commentBox.Text)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                ' The timer and the tooltip are components rather than child controls, so they are
                ' disposed here. Disposing the timer stops the ticks once the panel is gone.
                _refreshTimer.Dispose()
                _statusToolTip.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
