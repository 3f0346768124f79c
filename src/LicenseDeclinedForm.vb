''' <summary>
''' Tells the user that PinPoint closes because the licence agreement was declined on the first run.
''' </summary>
Public Class LicenseDeclinedForm

    Public Sub New()
        InitializeComponent()
        DeclinedTextBox.Text = String.Join(vbCrLf, {
            "You declined the license agreement, so PinPoint will now close.",
            "",
            "To use PinPoint, start it again and choose ""I Accept"" when the agreement is shown."})
    End Sub

End Class
