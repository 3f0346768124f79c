''' <summary>
''' Explains what a donation is for, opened from the "Why donate?" link in Options. It only shows
''' text; nothing here takes or sends a payment.
''' </summary>
Public Class WhyDonateForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly _textLabel As New Label()
    ' Its DialogResult closes the dialog, so it needs no Click handler.
    Private ReadOnly _closeButton As New Button()

    Public Sub New()
        _textLabel.Text =
            "PinPoint APRS is free, and it stays free. Every feature works whether you donate or not, " &
            "and nothing is ever locked away or asked for again." & vbCrLf & vbCrLf &
            "A donation is entirely voluntary. It helps pay for the time spent on new features and fixes, " &
            "for testing with radios, TNCs and GPS units, and for the web services PinPoint relies on." & vbCrLf & vbCrLf &
            "If PinPoint is useful to you and you would like to give something back, the Donate button in " &
            "Options opens the donation page in your web browser. Telling other radio amateurs about " &
            "PinPoint, or reporting a problem you found, helps just as much." & vbCrLf & vbCrLf &
            "Thank you, and 73."
        _textLabel.SetBounds(16, 16, 448, 230)
        _closeButton.Text = "Close"
        _closeButton.SetBounds(380, 256, 84, 28)
        _closeButton.DialogResult = DialogResult.OK

        Controls.AddRange({_textLabel, _closeButton})
        AcceptButton = _closeButton
        CancelButton = _closeButton
        ClientSize = New Size(480, 300)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Why Donate?"
    End Sub

End Class
