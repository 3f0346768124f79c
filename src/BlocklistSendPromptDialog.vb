Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' A dialog shown when a message is about to be sent to a blocked station,
''' whose replies would not be seen.
''' <para>
''' The user can remove the station from the block list and send (Yes),
''' send anyway (No), or cancel (Cancel).
''' </para>
''' </summary>
Public Class BlocklistSendPromptDialog

    ' the width of the label with the question, measured at 96 dpi
    Private Const TextWidth As Integer = 420

    ''' <summary>
    ''' Builds the question for the call sign and the block list entry that blocks it;
    ''' the caller acts on the dialog result.
    ''' </summary>
    Public Sub New(callsign As String, entry As BlocklistEntry)

        Text = "Blocked Station"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Font = SystemFonts.MessageBoxFont
        Icon = My.Forms.Main.Icon

        ' grow to fit the content
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' the text
        Dim question As String = BlocklistService.Normalize(callsign) & " is on your block list, so you won't see replies."
        ' An extra paragraph appears only for an all-SSIDs entry. Removing that entry unblocks
        ' every station of the base call sign, not just the one being sent to.
        If entry.IsAllSsids Then
            question &= vbNewLine & vbNewLine &
                "It is blocked by the entry for every station of " & entry.Callsign &
                ". Removing that entry unblocks all of them."
        End If

        Dim rootTable As New TableLayoutPanel With {
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .ColumnCount = 1,
            .Padding = New Padding(ScaleForDpi(14))
        }
        rootTable.Controls.Add(New Label With {
            .Text = question,
            .AutoSize = True,
            .UseMnemonic = False,
            .MaximumSize = New Size(ScaleForDpi(TextWidth), 0)
        })

        ' The Cancel button is created first so it can be wired below as the cancel button, the
        ' accept button and the focused control.
        Dim cancelChoice As Button = MakeButton("Cancel", DialogResult.Cancel)

        ' the buttons
        Dim buttonPanel As New FlowLayoutPanel With {
            .AutoSize = True,
            .WrapContents = False,
            .Anchor = AnchorStyles.Right,
            .Margin = New Padding(0, ScaleForDpi(14), 0, 0)
        }
        ' The buttons run left to right in the order added. Each one closes the dialog with its
        ' DialogResult: Yes, No or Cancel.
        buttonPanel.Controls.Add(MakeButton("Remove from block list and send", DialogResult.Yes))
        buttonPanel.Controls.Add(MakeButton("Send anyway", DialogResult.No))
        buttonPanel.Controls.Add(cancelChoice)
        rootTable.Controls.Add(buttonPanel)
        Controls.Add(rootTable)

        ' cancel button is default
        CancelButton = cancelChoice
        ' Enter and Escape both cancel, and focus starts on Cancel, so a stray key press never
        ' sends or unblocks.
        AcceptButton = cancelChoice
        ActiveControl = cancelChoice

    End Sub

    ''' <summary>
    ''' Converts a length measured at 96 dpi into device pixels, falling back to 96 when DeviceDpi
    ''' is 0.
    ''' </summary>
    Private Function ScaleForDpi(value As Integer) As Integer
        Dim dpi As Integer = If(ScreenDpi() > 0, ScreenDpi(), 96)
        Return CInt(value * dpi / 96.0)
    End Function

    ''' <summary>
    ''' The method is Shared because the button it builds depends only on its arguments.
    ''' </summary>
    Private Shared Function MakeButton(buttonText As String, result As DialogResult) As Button
        Return New Button With {
            .Text = buttonText,
            .AutoSize = True,
            .DialogResult = result
        }
    End Function

End Class
