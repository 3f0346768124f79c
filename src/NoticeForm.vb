''' <summary>
''' A plain notice: a read-only text and an OK button. About, WelcomeForm and LicenseDeclinedForm are
''' notices of their own caption, size and text.
''' </summary>
Public Class NoticeForm

    Protected Sub New(caption As String, size As Size, ParamArray lines As String())
        InitializeComponent()
        Text = caption
        ClientSize = size
        ' Placed from the size itself: Mono does not move anchored controls when the size is set here.
        NoticeTextBox.Size = New Size(size.Width - 24, size.Height - 68)
        OkButton.Location = New Point(size.Width - 112, size.Height - 44)
        NoticeTextBox.Text = String.Join(vbCrLf, lines)
    End Sub

End Class
