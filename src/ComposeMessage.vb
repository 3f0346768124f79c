Public Class ComposeMessage
    ''' <summary>
    ''' This is Shared, so every instance reads and writes the same value. Send sets it to "SEND"
    ''' and Save Draft sets it to "SAVEDRAFT". Cancel and Escape leave it as it was.
    ''' </summary>
    Public Shared _action As String
    Private Const DestinationRefreshMs As Integer = 2000
    Private ReadOnly _destinationTimer As New Timer()
    Private ReadOnly _noConnectionNote As New Label()
    Private _isDefaultDestinationApplied As Boolean
    Private Shared ReadOnly SendButtonColor As Color = Color.FromArgb(0, 122, 204)
    Private Shared ReadOnly SendButtonDisabledColor As Color = Color.FromArgb(160, 170, 182)
    Private Sub ComposeMessage_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Close()
        End If
    End Sub
    ''' <summary>
    ''' _action must be set before the form loads, since it decides which fields are offered.
    ''' </summary>
    Private Sub ComposeMessage_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' set what fields are availabe for filling
        Select Case _action
            Case "WRITE"
                SendButton.Enabled = True
                SaveDraftButton.Enabled = True
                TextBox2.ReadOnly = True
            Case "WRITEBULLETIN"
                SendButton.Enabled = True
                TextBox3.Visible = True

                ' The message number is hidden for bulletins, and the Send check skips it for
                ' them.
                Label3.Visible = False
                Label1.Text = "Bulletin"
                TextBox4.Visible = False
        End Select

        ' Release the live destination choices' refresh timer when the form closes
        AddHandler Me.Disposed, Sub(disposedSender, disposedArgs)
                                    _destinationTimer.Dispose()
                                    _byteCountToolTip.Dispose()
                                End Sub

        UpdateCharacterCount()

        ' Set the window title to the callsign of the person you are writing to
        UpdateTitle()

        ' Present the departing callsign as plain text, skipped by Tab, whenever
        ' the callsign cannot be changed here
        If TextBox2.ReadOnly Then
            ' Without a border the box would sit too low, so it is lined up with its label.
            TextBox2.BorderStyle = BorderStyle.None
            TextBox2.BackColor = BackColor
            TextBox2.Top = Label2.Top
        End If
        TextBox2.TabStop = Not TextBox2.ReadOnly

        ' Start the cursor in the body of the message instead of in the "To" box
        ActiveControl = TextBox1

        ' Give the disabled Send button a quieter color so its disabled state
        ' is clearly told apart from the enabled one
        AddHandler SendButton.EnabledChanged, Sub(sendSender, sendArgs)
                                                  SendButton.BackColor = If(SendButton.Enabled,
                                                                            SendButtonColor,
                                                                            SendButtonDisabledColor)
                                              End Sub

        ' Build the note shown among the Send via options when no connection
        ' can send messages
        _noConnectionNote.Text = "No connection can send messages right now."
        _noConnectionNote.AutoSize = True
        _noConnectionNote.ForeColor = Color.DimGray
        _noConnectionNote.Font = RadioButton1.Font
        _noConnectionNote.Visible = False
        DestinationsPanel.Controls.Add(_noConnectionNote)
        ' The flow break after the last choice puts the note on its own row below the choices.
        DestinationsPanel.SetFlowBreak(RadioButton2, True)

        RefreshDestinations()

        ' Keep the destination choices in sync with the connections as
        ' they come and go while the window is open.
        _destinationTimer.Interval = DestinationRefreshMs
        AddHandler _destinationTimer.Tick, AddressOf DestinationTimer_Tick
        _destinationTimer.Start()

        ' Show the message body and character count in their layout when the 
        ' window opens
        ArrangeDestinationRows()

    End Sub
    Friend Property EarlierMessage As AprsMessage
    Private Sub DestinationTimer_Tick(sender As Object, e As EventArgs)
        RefreshDestinations()
    End Sub

    ' Bring the "Send via" choices in line with the current state of the
    ' TNC connection(s) and, via the main window, which connections can send
    Private Sub RefreshDestinations()
        Try
            Dim availableDestinations As New List(Of BeaconDestination)()

            For Each choice In {BeaconDestination.Tnc1, BeaconDestination.Tnc2, BeaconDestination.AprsIs}
                ' TNC 2 is listed only when two TNCs are in use. Otherwise it is hidden and never
                ' available.
                Dim isShown = (choice <> BeaconDestination.Tnc2) OrElse TncSettings.IsDualTncInUse
                ' A connection can send only when the main window gives no reason against it.
                Dim isAvailable = isShown AndAlso Main.GetMessageUnavailableReason(choice) = String.Empty
                SetDestinationChoice(choice, Main.GetMessageDestinationText(choice), isShown, isAvailable)
                If isAvailable Then availableDestinations.Add(choice)
            Next

            Dim layoutChanged = _noConnectionNote.Visible
            _noConnectionNote.Visible = availableDestinations.Count = 0

            ' The Send button can only be used when at least one connection
            ' exists to send the message from
            SendButton.Enabled = availableDestinations.Count > 0

            ' When no destination has been chosen yet, offer a default choice
            ' for this contact
            If availableDestinations.Count > 0 AndAlso
               (Not _isDefaultDestinationApplied OrElse
                Not (RadioButton1.Checked OrElse Tnc2RadioButton.Checked OrElse RadioButton2.Checked)) Then
                GetDestinationButton(Main.GetDefaultMessageDestination(ToCallsign, EarlierMessage, availableDestinations)).Checked = True
                _isDefaultDestinationApplied = True
            End If

            ' Rearrange the rows when the connection note was shown or hidden,
            ' changing the destinations panel's height
            If layoutChanged <> _noConnectionNote.Visible Then
                ArrangeDestinationRows()
            End If
        Catch ex As Exception
            ' Errors are logged and dropped so the timer keeps running. The next tick tries again.
            Log("!!ComposeMessage.RefreshDestinations: " & ex.Message)
        End Try
    End Sub
    Public Property MessageBody As String
        Get
            Return TextBox1.Text
        End Get
        Set(value As String)
            TextBox1.Text = value
        End Set
    End Property
    Public Property FromCallsign As String
        Get
            Return TextBox2.Text.ToUpper
        End Get
        Set(value As String)
            TextBox2.Text = value.ToUpper
        End Set
    End Property
    Public Property ToCallsign As String
        Get
            Return TextBox3.Text.ToUpper
        End Get
        Set(value As String)
            TextBox3.Text = value.ToUpper
        End Set
    End Property

    Public Property MessageNumber As String
        Get
            Return TextBox4.Text
        End Get
        Set(value As String)
            If value <> "" Then
                TextBox4.Text = value
            Else
                TextBox4.Text = ""
            End If
        End Set
    End Property

    Public Property Action As String
        Get
            Return _action
        End Get
        Set(value As String)
            _action = value
        End Set
    End Property

    ' Set the text, visibility and usability of one "Send via" choice
    Friend Sub SetDestinationChoice(destination As BeaconDestination, text As String, isShown As Boolean, isAvailable As Boolean)
        Dim button = GetDestinationButton(destination)
        button.Text = text
        button.Visible = isShown
        button.Enabled = isShown AndAlso isAvailable
        ' Unchecking a disabled choice stops SelectedDestination from returning a connection that
        ' cannot send. It also lets the default be picked again on the next refresh.
        If Not button.Enabled Then button.Checked = False
    End Sub

    ' The connection chosen in the "Send via" choices
    Friend Property SelectedDestination As BeaconDestination
        Get
            ' With nothing checked this still returns Tnc1.
            If Tnc2RadioButton.Checked Then
                Return BeaconDestination.Tnc2
            ElseIf RadioButton2.Checked Then
                Return BeaconDestination.AprsIs
            Else
                Return BeaconDestination.Tnc1
            End If
        End Get
        Set(value As BeaconDestination)
            GetDestinationButton(value).Checked = True
        End Set
    End Property

    Private Function GetDestinationButton(destination As BeaconDestination) As RadioButton
        Select Case destination
            Case BeaconDestination.Tnc2
                Return Tnc2RadioButton
            Case BeaconDestination.AprsIs
                Return RadioButton2
            Case Else
                Return RadioButton1
        End Select
    End Function

    ' Rearrange the cells of the window around the "Send via" choices, keeping
    ' the gaps the designer sized them for whatever height they take up
    Private Sub ArrangeDestinationRows()
        Try
            ' The vertical gaps the window's cells are designed with
            Dim messageGap = TextBox1.Top - MessageLabel.Bottom
            Dim countGap = CharacterCountLabel.Top - TextBox1.Bottom
            Dim bottomGap = BottomPanel.Top - CharacterCountLabel.Bottom
            ' The spacing between the From and To rows, 134 - (86 + 34) = 14, is reused under the
            ' choices.
            Dim destinationGap = TextBox3.Top - TextBox2.Bottom

            ' Settle hidden controls' sizes before laying the window out
            PerformLayout()

            MessageLabel.Top = DestinationsPanel.Bottom + destinationGap
            TextBox1.Top = MessageLabel.Bottom + messageGap
            CharacterCountLabel.Top = TextBox1.Bottom + countGap

            ' The window grows or shrinks so the bottom panel keeps its gap under the character
            ' count.
            ClientSize = New Size(ClientSize.Width, CharacterCountLabel.Bottom + bottomGap + BottomPanel.Height)
        Catch ex As Exception
            Log("ComposeMessage.ArrangeDestinationRows: " & ex.Message)
        End Try
    End Sub
    Private Sub SendButton_Click(sender As Object, e As EventArgs) Handles SendButton.Click
        If TextBox1.Text = "" Or
            TextBox2.Text = "" Or
            TextBox3.Text = "" Then
            MsgBox("Can not send incomplete message. Please review and try again.",
                   MsgBoxStyle.Exclamation, "Message incomplete")
        ElseIf TextBox4.Text = "" And _action <> "WRITEBULLETIN" Then
            MsgBox("Please provide a Message number.",
                   MsgBoxStyle.Exclamation, "Message number missing")
        Else
            _action = "SEND"
            Close()
        End If
    End Sub

    Private Sub SaveDraftButton_Click(sender As Object, e As EventArgs) Handles SaveDraftButton.Click
        _action = "SAVEDRAFT"
        Close()
    End Sub
    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        ' MaxLength only caps characters, so a text with multi-byte characters can still pass 67
        ' bytes. Setting Text below fires this handler again, but the trimmed text fits, so it
        ' runs only once more.
        If Main.GetMessageByteCount(TextBox1.Text) > 67 Then
            Dim selectionStart = TextBox1.SelectionStart
            TextBox1.Text = Main.TrimToByteLimit(TextBox1.Text, 67)
            ' The caret is put back where it was, clamped to the shorter text. For example, a
            ' caret at 70 in text trimmed to 60 lands at 60.
            TextBox1.SelectionStart = Math.Min(selectionStart, TextBox1.TextLength)
        End If

        UpdateCharacterCount()
    End Sub

    Private Sub CancelMessageButton_Click(sender As Object, e As EventArgs) Handles CancelMessageButton.Click
        Close()
    End Sub

    ' True when the window is being used to edit a saved draft instead
    ' of write a new message
    Friend Property IsEditingDraft As Boolean

    ' Explains the character limit, since the byte limit is not obvious
    ' from the live count
    Private ReadOnly _byteCountToolTip As New ToolTip()

    ' Show the characters left in the message body's remaining bytes
    Private Sub UpdateCharacterCount()
        CharacterCountLabel.Text = Main.GetBytesLeftText(TextBox1.Text)
        _byteCountToolTip.SetToolTip(CharacterCountLabel,
                                     "An APRS message has room for 67 bytes. Letters A-Z and digits take 1 byte, " &
                                     "accented letters 2, Chinese characters 3 and emoji 4, so a message " &
                                     "with those holds fewer characters.")
    End Sub

    ' Set the window's title from the message state (editing a draft, writing a bulletin,
    ' writing to a specific callsign or writing a new message)
    Private Sub UpdateTitle()
        Dim title As String
        If IsEditingDraft Then
            title = "Edit Draft"
        ElseIf _action = "WRITEBULLETIN" Then
            title = "New Bulletin"
        ElseIf TextBox3.Text.Trim() <> String.Empty Then
            ' Only the title shows Ø in place of 0. ToCallsign keeps the digit.
            title = "Message to " & TextBox3.Text.Trim().Replace("0", "Ø")
        Else
            title = "New Message"
        End If

        HeaderTitleLabel.Text = title
        Text = title
    End Sub


    Private Sub ComposeMessage_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' When there is no recipient yet, this overrides the focus on the message body set during
        ' Load.
        If TextBox3.Text = "" Then
            TextBox3.Focus()
        End If
    End Sub

End Class
