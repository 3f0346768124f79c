Imports System.IO
Imports System.Text

Public Class CommMonitor

    Public Const CR = vbCr

    Private _ShowGPSButtonOn As Boolean = False


    ''' <summary>
    ''' Write colored text to the Communications Monitor form
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="type"></param>
    Public Sub Write(ByVal message As String, ByVal type As CommType)

        ' Remove CR/LF
        message = message.Replace(vbCr, "")
        ' CR/LF are removed before the hex pass, so line breaks vanish instead of showing as
        ' <0D><0A>, and each entry stays on one line.
        message = message.Replace(vbLf, "")

        ' Decode UTF-8
        If type = CommType.TNCread OrElse type = CommType.TNCsend OrElse type = CommType.Tnc2Read OrElse type = CommType.Tnc2Send Then

            ' Decoding runs before the hex pass, so it sees the characters as received.
            message = Main.DecodeUtf8IfValid(message)

        End If

        ' Control characters
        message = MakeControlCharactersVisible(message)

        ' Each CommType has a case below. An enum value without one leaves this as Color.Empty.
        Dim displayColor As Color

        Select Case type

            Case CommType.TNCread
                displayColor = Color.BlueViolet
            Case CommType.TNCsend
                displayColor = Color.DarkRed
            Case CommType.GPSread
                displayColor = Color.DarkOliveGreen
            Case CommType.APRSread
                displayColor = Color.DarkSlateGray
            Case CommType.APRSsend
                displayColor = Color.Red
            Case CommType.Tnc2Read
                displayColor = Color.MediumBlue
            Case CommType.Tnc2Send
                displayColor = Color.DarkOrange

        End Select

        ' GPS lines that arrive while hidden are dropped, not buffered. Showing GPS later does not
        ' bring them back.
        If type <> CommType.GPSread OrElse _ShowGPSButtonOn Then

            ' Only entries that are blank or whitespace after CR/LF removal are skipped. Control
            ' characters are already hex text by this point.
            If message.Trim() <> "" Then

                ' The colour is set before appending so the new entry takes it, then reset so
                ' later text does not inherit it.
                CommTextBox.SelectionStart = CommTextBox.TextLength
                CommTextBox.SelectionLength = 0
                CommTextBox.SelectionColor = displayColor
                CommTextBox.AppendText(DateTime.Now.ToString("[HH:mm:ss] ") & message & vbCrLf)
                CommTextBox.SelectionColor = CommTextBox.ForeColor

            End If

        End If

        ' This check runs on every call, even when nothing was appended.
        If CommTextBox.Lines.Count > 200 Then

            TrimRichTextBox()

        End If

    End Sub


    ''' <summary>
    ''' Replace binary/control characters using hex notation, for display, e.g. <20>
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns></returns>
    Private Shared Function MakeControlCharactersVisible(ByVal message As String) As String

        Dim controlCharactersPresent As Boolean = False

        ' Do we need to do this?
        For Each character In message

            If IsControlCharacter(character) Then
                controlCharactersPresent = True
                Exit For
            End If

        Next

        ' With no control characters, the original string is returned unchanged.
        If Not controlCharactersPresent Then Return message

        ' Convert to hex notation
        Dim output As New StringBuilder(message.Length + 16)

        For Each character In message

            If IsControlCharacter(character) Then

                ' Tab (9) becomes "<09>". "X2" sets a minimum of two digits, so U+2028 becomes
                ' "<2028>".
                output.Append("<"c).Append(AscW(character).ToString("X2")).Append(">"c)

            Else

                output.Append(character)

            End If

        Next

        Return output.ToString

    End Function


    Private Shared Function IsControlCharacter(ByVal character As Char) As Boolean

        Select Case AscW(character)

            ' Covers C0 controls, DEL, the C1 range and the Unicode line and paragraph separators.
            Case 0 To 31, ' ControlChars: e.g. CR and LF
                127 To 159, ' ISO Latin - OK to filter characters like ™ (153)?
                8232, ' unicode line separator
                8233 ' unicode 0x2029 paragraph separator

                Return True

            Case Else

                Return False

        End Select

    End Function


    ''' <summary>
    ''' Trim beginning of RichTextBox
    ''' </summary>
    Private Sub TrimRichTextBox()

        ' Remove old lines

        Dim SaveLinesA As Integer = 100

        Dim ChrStartPos As Integer = CommTextBox.GetFirstCharIndexFromLine(SaveLinesA)

        ' ReadOnly is switched off only around the deletion and restored right after it.
        CommTextBox.ReadOnly = False

        CommTextBox.Select(0, ChrStartPos)

        CommTextBox.SelectedText = ""

        CommTextBox.ReadOnly = True
        ' Moving the caret to the end keeps the view on the newest entry after the cut.
        CommTextBox.SelectionStart = CommTextBox.TextLength
        CommTextBox.ScrollToCaret()

    End Sub

    ''' <summary>
    ''' ShowGPS Button click - change the text
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ShowGPSButton_Click(sender As Object, e As EventArgs) Handles ShowGPSButton.Click

        If Not _ShowGPSButtonOn Then

            ShowGPSButton.Text = "◎  Hide GPS Data"
            _ShowGPSButtonOn = True

        Else

            ShowGPSButton.Text = "◎  Show GPS Data"
            _ShowGPSButtonOn = False

        End If

    End Sub

    ''' <summary>
    ''' Clear Data Button click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ClearDataButton_Click(sender As Object, e As EventArgs) Handles ClearDataButton.Click

        CommTextBox.Clear()

    End Sub

    ''' <summary>
    ''' Save Data Button click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SaveDataButton_Click(sender As Object, e As EventArgs) Handles SaveDataButton.Click

        ' An empty log opens no dialog.
        If CommTextBox.TextLength <> 0 Then

            ' Prompt user for file to save log

            Using saveFileDialog1 As New SaveFileDialog()

                saveFileDialog1.Title = "Save Communications Log"
                saveFileDialog1.Filter = "Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
                saveFileDialog1.DefaultExt = "txt"
                saveFileDialog1.FileName = "CommLog_" & DateTime.Now.ToString("yyyyMMdd_HHmmss")

                If saveFileDialog1.ShowDialog() = DialogResult.OK Then

                    Try

                        ' Overwrites an existing file of that name.
                        IO.File.WriteAllText(saveFileDialog1.FileName, CommTextBox.Text)

                    Catch ex As Exception

                        MessageBox.Show("Could not save the file." & Environment.NewLine & ex.Message, "Save Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)

                    End Try

                End If

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Ensure that the Communications Monitor form  is "TopMost" if that option is selected
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CommMonitor_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated

        ' This only ever sets TopMost on, never off.
        If My.Settings.keepTopMostWindows Then TopMost = True

    End Sub

    ''' <summary>
    ''' On closing, uncheck the MainForm menu item
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CommMonitor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        Main.CommMonitorWindowToolStripMenuItem.Checked = False

    End Sub

    ''' <summary>
    ''' On load restore window size / location from last run
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CommMonitor_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Size = My.Settings.commmonitorWindowSize
        Location = My.Settings.commmonitorWindowLocation

    End Sub

    ''' <summary>
    ''' Allow CommTextBox to handle hyperlinks
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CommTextBox_LinkClicked(sender As Object, e As LinkClickedEventArgs) Handles CommTextBox.LinkClicked

        Dim link As Uri = Nothing
        Dim linkText As String = e.LinkText

        If linkText.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then linkText = "http://" & linkText

        If Uri.TryCreate(linkText, UriKind.Absolute, link) AndAlso
            (link.Scheme = Uri.UriSchemeHttp OrElse link.Scheme = Uri.UriSchemeHttps) Then

            System.Diagnostics.Process.Start(link.AbsoluteUri)

        End If

    End Sub

    Public Enum CommType
        TNCread
        TNCsend
        GPSread
        APRSread
        APRSsend
        Tnc2Read
        Tnc2Send
    End Enum

End Class
