''' <summary>
''' Tells the user that PinPoint closes because the licence agreement was declined on the first run.
''' </summary>
Public Class LicenseDeclinedForm
    Inherits NoticeForm

    Public Sub New()
        MyBase.New("PinPoint APRS License Declined", New Size(460, 200),
            "You declined the license agreement, so PinPoint will now close.",
            "",
            "To use PinPoint, start it again and choose ""I Accept"" when the agreement is shown.")
    End Sub

End Class
